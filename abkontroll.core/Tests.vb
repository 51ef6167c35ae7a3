Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Text.RegularExpressions
Imports System.Math

''' <summary>
''' Every check returns 0 when the row passes, 1 when it fails and -1 when the check doesn't apply
''' or can't be run. Rows without a shape, or with an empty one, pass the geometry checks.
''' </summary>
Public Module Tests

    ''' <summary>
    ''' This dictionary is shared by both global uniqueness checks and lives as long as the module.
    ''' </summary>
    Private GlobalFieldUsed As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Holds the values ValueUnique has seen in each field of the current table; it is reset when the
    ''' table name changes.
    ''' </summary>
    Dim field_used As New Dictionary(Of Object, Boolean)

    Public Function GeomValueNotNull(F As IFeature, Params As ArrayList, FieldIndex As Integer) As Integer
        Try
            If FieldIndex = -1 Then Return -1
            ' A null or 0 stored value counts as a failure; any other value passes.
            If IsDBNull(F.Value(FieldIndex)) OrElse F.Value(FieldIndex) = 0 Then
                Return 1
            Else
                Return 0
            End If
        Catch abex As ABException
            ' ABException is passed up unchanged. Any other exception is reported with the row and
            ' field index and becomes -1. Every check follows the same pattern.
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    Public Function GeomValue(F As IFeature, Params As ArrayList, FieldIndex As Integer) As Integer
        Try
            If FieldIndex = -1 Then Return -1
            If Params.Count<> 1 Then Return -1
            Dim i As Integer
            Dim arr_Params() 
            arr_Params = Params(0)
            ' The field passes when it parses as a number and matches any listed value. A value
            ' that doesn't parse is an error, and an empty list gives 1.
            For i = 0 To UBound(arr_Params)
                Dim geomVal As Double
                If Double.TryParse(F.Value(FieldIndex), geomVal) Then
                    If CompareNumeric(geomVal, arr_Params(i)) = 0 Then
                        Return 0
                    Else
                        Continue For
                    End If
                Else
                    Return -1
                End If
            Next
            Return 1
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    ' Check whether an LineString feature contains non-linear segments.
  	Public Function GeomIsLinear(F As IFeature, Params As ArrayList, FieldIndex As Integer) As integer
        Dim NonLinearSegments As Boolean
        Try
            ' Cannot use NonLinear segments if table hasn't a geometry field. Linearity is always OK.
            If F.Shape Is Nothing Then
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ' Non-linearity isn't OK for point and multipoint features.
            ElseIf (F.Shape.GeometryType = esriGeometryType.esriGeometryPoint Or F.Shape.GeometryType = esriGeometryType.esriGeometryMultipoint) Then
                ' Points and multipoints have no segments, so the test doesn't apply and returns
                ' -1.
                Return -1
            Else
                CType(F.ShapeCopy, ISegmentCollection).HasNonLinearSegments(NonLinearSegments)
                ' Error if a feature contains non-linear segments.
                If NonLinearSegments Then Return 1
                ' Validation succeeded.
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    ' Check LineString and LinearRing geometries whether the start and the end points are unique.
    Public Function GeomNoSelfIntersect(F As IFeature, Params As ArrayList, FieldIndex As Integer) As integer
        Dim Partid As String = ""
        Try
            If F.Shape Is Nothing Then
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ' Self intersection test is not implemented for point features.
            ElseIf (F.Shape.GeometryType = esriGeometryType.esriGeometryPoint Or F.Shape.GeometryType = esriGeometryType.esriGeometryMultipoint) Then
                Return -1
            Else
                Dim i, j, m As Integer
                Dim geomColl As IGeometryCollection
                Dim ptColl, newCol As IPointCollection
                Dim p As IPoint
                Dim pts() As String
                Dim partID_list As ArrayList
                Dim PointDict As Dictionary(Of String, Integer)
				try 
					' A missing or short parameter list is swallowed and leaves Partid empty,
					' which runs the full test. Only "OGC" stops after the per-part check.
					Partid = Params(0)(0)
				Catch
				End try
                ' Test if a geometry can intersect itself:
                ' If a geometry is LineString, LinearRing or MultiLineString we can continue error testing.
                geomColl = F.Shape
                ' The polygon only serves as a container that concatenates the points of all parts
                ' in order.
                newCol = New Polygon
                partID_list = New ArrayList
                For i = 0 To geomColl.GeometryCount - 1
                    ptColl = geomColl.Geometry(i)
                    m = ptColl.PointCount - 1
                    ' pts holds m entries, one per vertex except the last, so a ring's closing
                    ' vertex isn't counted as a duplicate of its first. A ring stored as 5 points
                    ' gives 4 keys.
                    ReDim pts(m - 1)
                    For j = 0 To m
                        ' partID_list gets one entry per vertex, in the same order the parts are
                        ' appended to newCol, so index j in newCol maps back to the part the point
                        ' came from.
                        partID_list.Add(i)
                        p = ptColl.Point(j)
                        If j < m Then pts(j) = p.X & ";" & p.Y
                    Next j
                    ' Return an error if a part has duplicate vertexes (the last vertex is not counted).
                    If pts.Distinct().Count() <> m Then Return 1
                    newCol.AddPointCollection(ptColl)
                Next i
				' Test the Open Geospatial Consortium simple feature test before testing internal self intersection.
                If Partid = "OGC" Then Return 0

                ' Create a dictionary of possible duplicate points to compare to previous points.
                ' The first and last points of a LineString(used to compare to first point of the geometry), of each line of a MultiLineString and of a LinearRing can duplicate.
                PointDict = New Dictionary(Of String, Integer)
                ' The first and last points of the whole concatenation are skipped. A point seen
                ' again in the same part passes here, while a point seen again in a different part
                ' fails.
                m = newCol.PointCount - 2
                For j = 1 To m
                    p = newCol.Point(j)
                    ' Add first point(j=0) of feature to dictionary. If first point/part already exists, don't add it but compare.
                    If Not PointDict.ContainsKey(p.X & ";" & p.Y) Then
                        PointDict.Add(p.X & ";" & p.Y, partID_list(j))
                    ' Report a self intersect error: When comparing other points, return error on a second occurance of a point.
                    ElseIf Not (PointDict(p.X & ";" & p.Y) = partID_list(j)) Then
                        Return 1
                    End If
                Next j

                ' If we have not yet decided that the geometry is invalid, it is valid.
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    Public Function GeomAngles(F As IFeature, Params As ArrayList, FieldIndex As Integer, ByRef ErrorLocations As List(Of IPoint)) As Integer
        Dim NonLinearSegments As Boolean
		Dim Angle as String
		Dim Par_Angles() As String
        Try
			' Cannot compare angles if table hasn't geometry field. Check if table has shape field.
            If F.Shape Is Nothing Then
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ' Test is done only in linear geometries.
            Else
                ' Angles are not tested for point and multipoint features.
                If F.Shape.GeometryType = esriGeometryType.esriGeometryPoint Or F.Shape.GeometryType = esriGeometryType.esriGeometryMultipoint Then Return -1
				With CType(F.ShapeCopy, ISegmentCollection)
					.HasNonLinearSegments(NonLinearSegments)
					' Parts with curves make the feature pass before the parameters are checked,
					' so such a feature passes even when parameters are missing.
					If NonLinearSegments Then Return 0
				End with

                ' If not field index, or parameters are not given from customer, return exception error.
				If FieldIndex = -1 Or Not Params.Count = 1 Then Return -1

                Dim i As Integer
				Par_Angles = Params(0)
                Dim Uni As Integer = UBound(Par_Angles,1)

                Dim geomColl As IGeometryCollection
                Dim segmentColl As ISegmentCollection
                Dim curve As ICurve
                Dim LineSegment1, LineSegment2 As ILine
                Dim j As Long
                Dim currentAngle As Double
                Dim ErrorFound = False

                Dim newPoint As IPoint

                geomColl = F.ShapeCopy
                For i = 0 To geomColl.GeometryCount - 1
                    segmentColl = geomColl.Geometry(i)
                    curve = segmentColl
                    ' Look for adjacent lines and test whether the angle between them matches a valid angle.
                    For j = 0 To segmentColl.SegmentCount - 2
                        ' GeomAngles serves as the flag for the current joint. It is set to 1 and
                        ' cleared when the angle matches any valid value.
                        GeomAngles = 1

                        LineSegment1 = segmentColl.Segment(j)
                        LineSegment2 = segmentColl.Segment(j + 1)

                        ' Get the angle between the two LineSegments in decimal degrees.
                        currentAngle = CalcAngleBetweenLines(LineSegment1, LineSegment2, True)

                        ' Compare the two segments' angle to the valid angles.
                        For m As Integer = 0 To Uni
							Angle = Par_Angles(m)
                            If CompareNumeric(currentAngle, Angle) = 0 Then GeomAngles = 0
                        Next m

						' Report an error if the angle between the lines isn't valid.
                        If GeomAngles = 1 Then
                            ErrorFound = True
                            ' The error location is in the point between the lines.
                            newPoint = PointFromAngle(LineSegment1, LineSegment2)
                            ' The error point is made Z-aware and given the feature's spatial
                            ' reference so that it is shown with the feature.
                            CType(newPoint, IZAware).ZAware = True
                            newPoint.SpatialReference = F.Shape.SpatialReference
                            ErrorLocations.Add(newPoint)
                            ' Without FindAllSpatialErrors the first bad joint ends the test.
                            ' Otherwise every bad joint is collected, and the result is decided
                            ' after all parts.
                            If Not ABKFuncs.Conf.FindAllSpatialErrors Then Return 1
                        End If
                    Next j
                    ' For closed rings, the last line and the first line haven't been compared yet.
                    If curve.IsClosed Then
                        ' After the loop above finishes, j holds SegmentCount - 1, so Segment(j)
                        ' is the last segment of the part and is paired with Segment(0) to close
                        ' the ring.
                        LineSegment1 = segmentColl.Segment(j)
                        LineSegment2 = segmentColl.Segment(0)
                        currentAngle = CalcAngleBetweenLines(LineSegment1, LineSegment2, True)
                        GeomAngles = 1

                        ' Compare the two segments' angle to the valid angles.
                        For m As Integer = 0 To Uni
							Angle = Par_Angles(m)
                            If CompareNumeric(currentAngle, Angle) = 0 Then GeomAngles = 0
                        Next m

						' Report an error if the angle between the lines isn't valid.
                        If GeomAngles = 1 Then
                            ErrorFound = True
                            ' The error location is in the point between the lines.
                            newPoint = PointFromAngle(LineSegment1, LineSegment2)
                            CType(newPoint, IZAware).ZAware = True
                            newPoint.SpatialReference = F.Shape.SpatialReference
                            ErrorLocations.Add(newPoint)
                            If Not ABKFuncs.Conf.FindAllSpatialErrors Then Return 1
                        End If
                    End If
                Next i
                If ErrorFound Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    ' Check that Multipart feature doesn't contain more than one geometry.
    Public Function NotMultiPart(F As IFeature, Params As ArrayList, FieldIndex As Integer) As Integer
        Try
            If F.Shape Is Nothing Then   'If table doesn't have shape field, return validation ok.
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            Else
                ' A single point always passes. Other types count their parts.
                Select Case F.Shape.GeometryType
                    Case esriGeometryType.esriGeometryPoint
                        Return 0
                    Case esriGeometryType.esriGeometryPolygon
                        ' Only exterior rings are counted, so holes don't make a polygon
                        ' multipart. One outer ring with two holes passes; two outer rings fail.
                        If CType(F.Shape, IPolygon).ExteriorRingCount = 1 Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case Else
                        If CType(F.Shape, IGeometryCollection).GeometryCount = 1 Then
                            Return 0
                        Else
                            Return 1
                        End If
                End Select
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    ' Check number of vertexes for a feature geometry.
    Public Function GeomVertexCount(F As IFeature, Params As ArrayList, FieldIndex As Integer) As Integer
        Dim i As Integer
        Dim pt As IPointCollection
        Dim arrayPointNum() As String
        Try
            If F.Shape Is Nothing Then   'If table doesn't have shape field, return validation ok.
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ElseIf FieldIndex = -1 Or Not Params.Count = 1 Then
                Return -1
            ElseIf F.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                Return -1
            Else
                arrayPointNum = Params(0)
                Dim Uni As Integer = UBound(arrayPointNum, 1)
                pt = F.Shape
                For i = 0 To Uni
                    ' Validation succeeds, if the number of vertexes for a geometry is valid.
                    If CompareNumeric(pt.PointCount, arrayPointNum(i)) = 0 Then
                        Return 0
                    End If
                Next i

                Return 1
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
   ' Test length of a LineString segment.
    Public Function GeomSegmentLength(F As IFeature, Params As ArrayList, FieldIndex As Integer, ByRef ErrorLocations As List(Of IPoint)) As Integer
          Try
            Dim geomColl As IGeometryCollection
            Dim segmentColl As ISegmentCollection
            Dim newPoint As IPoint
            Dim l As Long
            Dim ErrorFound As Boolean
            If F.Shape Is Nothing Then   'If table doesn't have shape field, return validation ok.
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ElseIf FieldIndex = -1 Or Not Params.Count = 1 then
                Return -1
            ElseIf F.Shape.GeometryType = esriGeometryType.esriGeometryPoint Or F.Shape.GeometryType = esriGeometryType.esriGeometryMultipoint Then
                Return -1
            Else
                Dim i As Integer
                Dim arrayLen() As String
                arrayLen = Params(0)
                Dim Uni As Integer = UBound(arrayLen,1)
                ErrorFound = False
                geomColl = F.Shape
                For i = 0 To geomColl.GeometryCount - 1
                    segmentColl = geomColl.Geometry(i)
                    For l = 0 To segmentColl.SegmentCount - 1
                        Dim IsError = True
                        For m As Integer = 0 To Uni
                            ' A segment passes when its length matches any listed value. Every
                            ' segment in every part is checked.
                            If CompareNumeric(segmentColl.Segment(l).Length, arrayLen(m)) = 0 Then IsError = False
                        Next m
                        If IsError Then
                            newPoint = New Point
                            ErrorFound = True
                            ' The error location is the segment's from point, with its Z copied.
                            newPoint.PutCoords(segmentColl.Segment(l).FromPoint.X, segmentColl.Segment(l).FromPoint.Y)
                            ' Set vertex z value.
                            newPoint.Z = segmentColl.Segment(l).FromPoint.Z
                            CType(newPoint, IZAware).ZAware = True

                            ' Set spatial reference to a new point.
                            newPoint.SpatialReference = F.Shape.SpatialReference

                            ' The error location is in the first point of the first line with incorrect length segment.
                            ErrorLocations.Add(newPoint)
                            If Not ABKFuncs.Conf.FindAllSpatialErrors Then
                                Return 1
                            End If
                        End If
                    Next l

                Next i
                If ErrorFound Then
                    Return 1
                End If
                 Return 0
            End If

        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
   End Function    

    ' Check that no vertex repeats within a part, so that a line doesn't form a closed loop.
    Public Function GeomClosedLoop(F As IFeature, Params As ArrayList, FieldIndex As Integer) As Integer
        Try
            If F.Shape Is Nothing Then   'Number of vertexes can't be tested unless feature has geometry. Return validation ok, if that is the case.
                Return  0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ElseIf FieldIndex = -1 Or Not Params.Count = 0 Then
                Return -1
            ElseIf F.Shape.GeometryType = esriGeometryType.esriGeometryPoint Or F.Shape.GeometryType = esriGeometryType.esriGeometryMultipoint Then
                Return -1
            Else
                Dim lin, seg As Integer

                Dim  geomColl As IGeometryCollection
                geomColl = F.Shape
                For lin=0 to geomColl.GeometryCount - 1
                    Dim ptColl As IPointCollection4
                    ptColl =geomColl.Geometry(lin)
                    Dim uni As Integer
                    ' A polygon ring repeats its first vertex as the last one, so that vertex is
                    ' left out. For lines every vertex is compared, so a line ending on its start
                    ' point fails. A ring of 5 stored points compares indexes 0 to 3.
                    If F.Shape.GeometryType = esriGeometryType.esriGeometryPolygon Then
                        uni = ptColl.PointCount - 2
                    Else
                        uni = ptColl.PointCount - 1
                    End If
                    ' Every pair of vertexes in a part is compared, so the work grows with the
                    ' square of the vertex count. The first repeat ends the test with 1.
                    For seg = 0 To uni
                        For i As Integer = seg + 1 To uni
                            If ptColl.Point(seg).Compare(ptColl.Point(i)) = 0 Then
                                Return 1
                            End If
                        Next i
                    Next seg
                Next lin
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    'Node-Line coincidence type 1 test, tests one line.
    Public Function GeomNodeLineCoincidence(F As IFeature, Params As ArrayList, FieldIndex As Integer, ByRef ErrorLocations As List(Of IPoint), Optional SelectionKey As String = "") As Integer
        Try
            If F.Shape Is Nothing Then   'If table doesn't have shape field, return validation ok.
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ElseIf FieldIndex = -1 Or Params.Count<1 Then
                Return -1
            ElseIf F.Shape.GeometryType = esriGeometryType.esriGeometryPolygon Or F.Shape.GeometryType = esriGeometryType.esriGeometryMultipoint Then
                Return -1
            Else
                Dim parbuf As ITopologicalOperator
                Dim bufGeom As IGeometry
                Dim pFtrCls As IFeatureClass
                Dim p As IPoint
                Dim geomColl As IPointCollection
                Dim errorFound As Boolean = False

                pFtrCls = F.Class

                ' Need to buffer the points to test for proximity.
                ' If the feature is a Point, then test its buffer against the other features.
                If F.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                    parbuf = F.Shape
                    bufGeom = parbuf.Buffer(Params(0)(0))

                    ' Without a selection set, the point's buffer is tested with the Contains
                    ' relation. With one, any intersection counts.
                    If SelectionKey = "" Then
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelContains, pFtrCls, F, Nothing) = 1 Then
                            ' Create a new Point as the error location.
                            p = F.ShapeCopy
                            p.SpatialReference = F.Shape.SpatialReference

                            ' Add the Point to the ErrorLocations List for highlighting in the TOC.
                            ErrorLocations.Add(p)
                            errorFound = True
                            Return 1
                        End If
                    Else
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, ABKFuncs.pSelSet(SelectionKey)) = 1 Then
                            ' Create a new Point as the error location.
                            p = F.ShapeCopy
                            p.SpatialReference = F.Shape.SpatialReference
                            ErrorLocations.Add(p)
                            errorFound = True
                            Return 1
                        End If
                    End If

                    ' If the feature is a LineString, create test buffers at the endpoints and test these bufferedPoint geometries
                    ' against the featuresToTest.
                ElseIf F.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then

                    geomColl = F.Shape

                    ' Find the start node of the line.
                    p = geomColl.Point(0)

                    parbuf = p
                    ' A small fixed buffer first checks whether the start node actually touches
                    ' another feature. In that case the node counts as connected and only the end
                    ' node is tested.
                    bufGeom = parbuf.Buffer(0.01)

                    If SelectionKey = "" Then
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, Nothing) = 1 Then
                            GoTo EndNode
                        End If
                    Else
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, ABKFuncs.pSelSet(SelectionKey)) = 1 Then
                            GoTo EndNode
                        End If
                    End If

                    ' If the start node doesn't touch another feature, buffer it with the given tolerance and test again.
                    parbuf = p
                    ' Reaching here means nothing touches the node. A feature inside the tolerance
                    ' buffer is a near miss and counts as an error.
                    bufGeom = parbuf.Buffer(Params(0)(0))

                    If SelectionKey = "" Then
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, Nothing) = 1 Then
                            ' Set the Spatial Reference so the point is drawn at the ArcMap map.
                            p.SpatialReference = F.Shape.SpatialReference

                            ' Add the Point to the ErrorLocations List for highlighting in the TOC.
                            ErrorLocations.Add(p)
                            errorFound = True
                            If ABKFuncs.Conf.FindAllSpatialErrors Then GoTo EndNode
                            Return 1

                        End If
                    Else
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, ABKFuncs.pSelSet(SelectionKey)) = 1 Then
                            ' Set the Spatial Reference so the point is drawn at the ArcMap map.
                            p.SpatialReference = F.Shape.SpatialReference

                            ' Add the Point to the ErrorLocations List for highlighting in the TOC.
                            ErrorLocations.Add(p)
                            errorFound = True
                            If Not ABKFuncs.Conf.FindAllSpatialErrors Then
                                Return 1
                            End If
                        End If
                    End If
EndNode:
                    ' Find the end node of the line.

                    p = geomColl.Point(geomColl.PointCount - 1)

                    parbuf = p
                    bufGeom = parbuf.Buffer(0.01)

                    ' If the end node touches another feature, quit testing.

                    If SelectionKey = "" Then
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, Nothing) = 1 Then
                            ' End node touches another feature, so only a start node error counts. Quit test.
                            GoTo Done

                        End If
                    Else
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, ABKFuncs.pSelSet(SelectionKey)) = 1 Then
                            GoTo Done

                        End If
                    End If
                    ' Buffer the end node with the given tolerance and test again.
                    parbuf = p
                    bufGeom = parbuf.Buffer(Params(0)(0))

                    If SelectionKey = "" Then
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, Nothing) = 1 Then
                            ' Set the Spatial Reference so the node is drawn at the ArcMap map.
                            p.SpatialReference = F.Shape.SpatialReference

                            ' Add the Point to the ErrorLocations List for highlighting in the TOC.
                            ErrorLocations.Add(p)
                            errorFound = True
                            If Not ABKFuncs.Conf.FindAllSpatialErrors Then GoTo Done
                            Return 1

                        End If
                    Else
                        If PointToGeomRelation(bufGeom, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F, ABKFuncs.pSelSet(SelectionKey)) = 1 Then
                            ' Set the Spatial Reference so the node is drawn at the ArcMap map.
                            p.SpatialReference = F.Shape.SpatialReference

                            ' Add the Point to the ErrorLocations List for highlighting in the TOC.
                            ErrorLocations.Add(p)
                            errorFound = True
                            If ABKFuncs.Conf.FindAllSpatialErrors Then
                                Return 1
                            End If
                        End If
                    End If
                End If
Done:
                ' Reached when no branch returned. errorFound is set only where a location was
                ' added.
                If errorFound Then
                    Return 1
                Else
                    Return 0 ' No errors were found.
                End If
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function


    Public Function GeomZNotEqual(F As IFeature, Params As ArrayList, FieldIndex As Integer, ByRef ErrorLocations As List(Of IPoint)) As Integer
        Try
            If F.Shape Is Nothing Then   'If table doesn't have shape field, return validation ok.
                Return 0
            ElseIf F.Shape.IsEmpty Then
                Return 0
            ElseIf FieldIndex = -1 Or Not Params.Count = 0 Then
                Return -1
            Else
                Dim pFtrCls As IFeatureClass

                pFtrCls = F.Class

            ' Test the end nodes of a line.
            If F.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                    Dim geomColl As IPointCollection
                    Dim pt As IPoint
                    geomColl = F.Shape
                    pt = geomColl.Point(0)
                    If PointZNotEqual(pt, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F) = 1 Then
                        ' Set the Spatial Reference so the point is drawn at the ArcMap map.
                        pt.SpatialReference = F.Shape.SpatialReference

                        ' Add the Point to the ErrorLocations List for highlighting in the TOC.
                        ErrorLocations.Add(pt)

                        Return 1
                    End If

                    ' Test the last vertex of the line.
                    pt = geomColl.Point(geomColl.PointCount - 1)
                    If PointZNotEqual(pt, esriSpatialRelEnum.esriSpatialRelIntersects, pFtrCls, F) = 1 Then
                    ' Set the Spatial Reference so the point is drawn at the ArcMap map.
                        pt.SpatialReference = F.Shape.SpatialReference

                        ' Add the Point to the ErrorLocations List for highlighting in the TOC.
                        ErrorLocations.Add(pt)
                        Return 1
                    End If

                    Return 0 ' No errors found.

                Else
                    Return -1    ' Function only applies to lines.
                End If
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    Public Function ValueDomainOK(F As IRow, Params As ArrayList, FieldIndex As Integer) As Integer
        Dim dom As IDomain = Nothing

        Dim tbl As ITable
        Dim i As Integer
        Dim FieldName, SubtypeName As String, enumsubtypes As IEnumSubtype
        Dim SubtypeCode, Code As Integer

        Try
            If FieldIndex = -1 Then Return -1
            tbl = F.Table
            With tbl
                ' With subtypes, the domain is looked up for the row's subtype first. The field's
                ' own domain is used only when the subtype has none.
                If CType(tbl, ISubtypes).HasSubtype = True Then
                    FieldName = F.Fields(FieldIndex).Name
                    SubtypeCode = F.Value(CType(tbl, ISubtypes).SubtypeFieldIndex)
                    ' When the checked field is the subtype field itself, the value must equal one
                    ' of the table's subtype codes, and no domain is consulted.
                    If CType(tbl, ISubtypes).SubtypeFieldIndex = FieldIndex Then
                        enumsubtypes = CType(tbl, ISubtypes).Subtypes
                        SubtypeName = enumsubtypes.Next(Code)
                        While SubtypeName IsNot Nothing
                            If Code = F.Value(FieldIndex) Then
                                ' Values ok.
                                Return 0
                            End If
                            SubtypeName = enumsubtypes.Next(Code)
                        End While
                        Return 1 'Subtype value not found in the list of valid subtypes.
                    End If

                    If Not CType(tbl, ISubtypes).Domain(SubtypeCode, FieldName) Is Nothing Then
                        dom = CType(tbl, ISubtypes).Domain(SubtypeCode, FieldName)
                    End If
                End If
                If (dom Is Nothing) Then
                    If Not .Fields(FieldIndex).Domain is Nothing Then
                        dom = .Fields(FieldIndex).Domain
                    Else
                        ' A field with no domain at all passes.
                        Return 0
                    End If
                End If
                ' Once a domain applies, a null value fails.
                If IsDBNull(F.Value(FieldIndex)) Then
                    Return 1
                End If
                Select Case dom.Type
                    Case esriDomainType.esriDTCodedValue                
                        With CType(dom, ICodedValueDomain)
                            For i = 0 To .CodeCount - 1
                                ' The value passes when it equals any code of the coded-value
                                ' domain.
                                If F.Value(FieldIndex) = .Value(i) Then
                                    Return 0
                                End If
                            Next i
                        End With
                        Return 1
                    Case esriDomainType.esriDTRange
                        With CType(dom, IRangeDomain)
                            If CBool(F.Value(FieldIndex) >= .MinValue And F.Value(FieldIndex) <= .MaxValue) Then
                                Return 0
                            Else
                                Return 1
                            End If
                        End With
                    Case esriDomainType.esriDTString
                        Return 1
                    Case else
						Return -1
                End Select     
            End With    ' tbl
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

   

    Public Function ValueNotNull(F As IRow, Params As ArrayList, FieldIndex As Integer) As Integer
        Try
            If FieldIndex = -1 Then Return -1
            If IsDBNull(F.Value(FieldIndex)) Then
                Return 1
            Else
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    Public Function ValueNot(F As IRow, Params As ArrayList, FieldIndex As Integer, FieldType As esriFieldType) As Integer
        Try
            If FieldIndex = -1 Then Return -1
            If Not Params.Count = 1 Then Return -1
            Dim i as integer
            Dim tmp As String
            Dim arr_Params() as string
            arr_Params = Params(0)
            For i = 0 To UBound(arr_Params)
                Dim comparison As Integer
                tmp = arr_Params(i)
                ' A NULL token, in any letter case, forbids only a null value, and any other token
                ' only a non-null one; the next token is checked after it.
                If String.Compare(tmp, "NULL", True) = 0 Then
                    If IsDBNull(F.Value(FieldIndex)) Then
                        Return 1
                    Else
                        Continue For
                    End If
                End If
                ' A null value passes every token other than NULL.
                If IsDBNull(F.Value(FieldIndex))
                    Continue For
                End If
                Select Case FieldType
                    Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSmallInteger, _
                         esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeOID
                        comparison = CompareNumeric(F.Value(FieldIndex), tmp)
                        ' From CompareNumeric, 1 means different and 0 means equal. Anything else
                        ' is treated as a type error.
                        If comparison = 1 Then     ' Continue loop
                            Continue For
                        ElseIf comparison = 0 Then ' error
                            Return 1
                        Else        ' Error in data type
                            Return -1
                        End If
                    Case esriFieldType.esriFieldTypeDate
                        comparison = CompareDate(F.Value(FieldIndex), tmp)
                        If comparison = 1 Then     ' Continue loop
                            Continue For
                        ElseIf comparison = 0 Then ' error
                            Return 1
                        Else        ' Error in date type
                            Return -1
                        End If
                    Case esriFieldType.esriFieldTypeString
                        ' String tokens are regular expressions anchored at both ends, so the
                        ' whole value must match. "A.*" forbids any value starting with A. Regex
                        ' metacharacters in a token keep their regex meaning.
                        Dim regex As New Regex("^" & tmp & "$")
                        Dim match As Match
                        match = regex.Match(F.Value(FieldIndex))
                        If match.Success Then
                            Return 1
                        End If
                    Case Else
                        Return -1
                End Select
            Next i
            Return 0
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    Public Function RegExpValue(F As IRow, Params As ArrayList, FieldIndex As Integer) As Integer
        Try
            If FieldIndex = -1 Or Not Params.Count = 1 Then Return -1
            ' Null values fail before the pattern runs.
            If IsDBNull(F.Value(FieldIndex)) Then
                Return 1
            End If
            Dim arr_Params(), Regexp As String
            arr_Params = Params(0)
            Regexp = arr_Params(0)
            ' The pattern isn't anchored, so a match anywhere in the value passes unless the
            ' pattern contains ^ and $ itself. Only the first parameter is used.
            Dim regex As New Regex(Regexp)
            Dim match As Match
            match = regex.Match(F.Value(FieldIndex))
            If match.Success Then
                Return 0
            End If
            Return 1
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    Public Function RegExpValueNot(F As IRow, Params As ArrayList, FieldIndex As Integer) As Integer
        Try
            If FieldIndex = -1 Or Not Params.Count = 1 Then Return -1
            If IsDBNull(F.Value(FieldIndex)) Then
                Return 1
            End If
            Dim arr_Params(), Regexp As String
            arr_Params = Params(0)
            Regexp = arr_Params(0)
            ' The pattern is unanchored as in RegExpValue, so a match anywhere in the value fails
            ' the row.
            Dim regex As New Regex(Regexp)
            Dim match As Match
            match = regex.Match(F.Value(FieldIndex))
            If match.Success Then
                Return 1
            End If
            Return 0
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function
    Public Function Value(F As IRow, Params As ArrayList, FieldIndex As Integer, FieldType As esriFieldType) As Integer
        Try
            If FieldIndex = -1 Then Return -1
            If Not Params.Count = 1 Then Return -1

            Dim tmp As String
            Dim arr_Params() as string
            arr_Params = Params(0)

            For i As Integer = 0 To UBound(arr_Params)
                tmp = arr_Params(i)

                ' This mirrors ValueNot: a NULL token passes only a null value, and a non-null
                ' value goes on to the next token.
                If String.Compare(tmp, "NULL", True) = 0 Then
                    If IsDBNull(F.Value(FieldIndex)) Then
                        Return 0
                    Else
                        Continue For
                    End If
                End If
                If IsDBNull(F.Value(FieldIndex)) Then
                    Return 0
                End If

                Select Case FieldType
                    Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSmallInteger, _
                         esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeOID
                        ' The value passes as soon as it matches any token. It returns 1 only when
                        ' no token matches.
                        If CompareNumeric(F.Value(FieldIndex), tmp) = 0 Then Return 0
                    Case esriFieldType.esriFieldTypeDate
                        If CompareDate(F.Value(FieldIndex), tmp) = 0 Then Return 0
                    Case esriFieldType.esriFieldTypeString
                        Dim regex As New Regex("^" & tmp & "$")
                        Dim match As Match
                        match = regex.Match(F.Value(FieldIndex))
                        If match.Success Then Return 0
                    Case Else
                        Return -1
                End Select
            Next i
            Return 1
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    Public Function IdenticalPair(F As IRow, Params As ArrayList, FieldIndex As Integer, Vali as String) As Integer
        Try
            If Not Params.Count= 1 Then Return -1
            If FieldIndex = -1 Then Return -1
            Dim pairfield_index As Integer = F.Fields.FindField(Params(0)(0))
            Dim val1 As Object = F.Value(FieldIndex)
            Dim val2 As Object = F.Value(pairfield_index)
            ' Null values of the checked field pass and aren't stored.
            If IsDBNull(val1) Then Return 0

            Dim v1 As Object
            ' The first row seen with a value of this field stores its pair value. Each later row
            ' with the same value must carry the same pair value, and a null matches only a null.
            ' Rows (X, 5), (X, 5), (X, 6) give 0, 0, 1. The state lives in ABKFuncs.identicalpairs
            ' under a key built from Vali and the pair field index.
            If ABKFuncs.identicalpairs.ContainsKey(Vali & pairfield_index) Then
                If ABKFuncs.identicalpairs(Vali & pairfield_index).ContainsKey(val1) Then
                    v1=ABKFuncs.identicalpairs(Vali & pairfield_index)(val1)
                    If (IsDBNull(val2) And Not IsDBNull(v1)) Or (IsDBNull(v1) And Not IsDBNull(val2))
                        Return 1
                    ElseIf IsDBNull(v1) and IsDBNull(val2) Then
                        Return 0
                    ElseIf val2 <> v1 Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    ABKFuncs.identicalpairs(Vali & pairfield_index).Add(val1, val2)
                    Return 0
                End If
            Else  'If a paircontrol hasn't been done in this profile
                Dim dict = New Dictionary(Of Object, Object)
                dict.Add(val1, val2)
                ABKFuncs.identicalpairs.Add(Vali & pairfield_index, dict)     ' Add key and value to a dictionary
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    Public Function ValueInJoinedTable(F As IRow, FieldIndex as Integer, Vali As String) as integer
        Try
        If FieldIndex = -1 Then Return -1
        If  IsDBNull(F.Value(FieldIndex))  Then Return 0
        ' Non-null values must appear in ABKFuncs.intable for Vali.
        If ABKFuncs.intable(Vali).Contains(F.Value(FieldIndex))  Then Return 0
        Return 1
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    Public Function ValueDependNot(F As IRow, Params As ArrayList, FieldIndex As Integer, FieldType As esriFieldType, p_load As Boolean, jrk As Integer) As Integer
        Dim tmp, ChkFieldName As String
        Dim ChkFieldIndex() As Integer
        Dim LoopCount, i, j As integer
        Dim params_pair(), arr_Params() As String
        Dim Uni As Integer
        Dim params_param()
        Dim arr As Dictionary(Of Integer, Boolean) = New Dictionary(Of Integer, Boolean)
        Dim arr1 As Dictionary(Of Integer, Dictionary(Of Integer, Integer())) = New Dictionary(Of Integer, Dictionary(Of Integer, Integer()))
        Dim arr2 As Dictionary(Of Integer, Dictionary(Of Integer, Object())) = New Dictionary(Of Integer, Dictionary(Of Integer, Object()))
        Dim arr3 As Dictionary(Of Integer, Integer()) = New Dictionary(Of Integer, Integer())
        Dim arr4 As Dictionary(Of Integer, Object()) = New Dictionary(Of Integer, Object())
        Dim arr5 As Dictionary(Of Integer, Dictionary(Of Integer, Boolean)) = New Dictionary(Of Integer, Dictionary(Of Integer, Boolean))
        Dim Compare_Value  As Integer
        Try
            If FieldIndex = -1 Then Return -1
            If Params.Count< 3 Or Params.Count Mod 2 = 0 Then Return -1
            arr_Params = Params(0)
            Uni = UBound(arr_Params,1)
            ' Params holds the trigger values first, then one (field name, allowed values) pair
            ' per condition, so the count must be odd and at least 3. With 5 entries LoopCount is
            ' 2: Params(1) and Params(2) form the first condition, Params(3) and Params(4) the
            ' second.
            LoopCount = (Params.Count - 1) / 2

            ' p_load = False: the parameters are parsed and stored in dictionaries.
            ' p_load = True: the parameters are loaded from the dictionaries.
            If Not p_load Then
                ' The first call resolves the condition field names to indexes and caches them by
                ' rule key, field index and jrk. Later calls with p_load True read that cache. A
                ' p_load True call for a field and jrk never stored fails on the missing key and
                ' becomes -1. Adding the same jrk twice for one field throws and also becomes -1.
                ReDim ChkFieldIndex(LoopCount - 1)
                ReDim params_param(LoopCount - 1)
                For i = 2 To Params.Count - 1 Step 2
                    params_pair = Params(i - 1)
                    If UBound(params_pair,1)<> 0 Then Return -1
                    tmp = UCase(params_pair(0))
                    ' Pair i goes to slot i / 2 - 1, so i = 2 gives slot 0 and i = 4 gives slot 1.
                    ' The slot starts at -1 so that an unmatched name can be detected below.
                    ChkFieldIndex((i / 2) - 1) = -1
                    For j = 0 To F.Table.Fields.FieldCount - 1
                        ChkFieldName = F.Table.Fields(j).Name.ToUpper
                        ' Field names are compared in upper case, so the match ignores letter
                        ' case.
                        If tmp = ChkFieldName Then
                            ChkFieldIndex((i / 2) - 1) = j
                            Exit For
                        End If
                    Next j
                    'Error if the name of the parameter isn't found to field table.
                    If ChkFieldIndex((i / 2) - 1) = -1 Then Return -1
                    params_param((i / 2) - 1) = Params(i)
                Next i
               
                ' The three shared dictionaries are filled together under the same rule key, so
                ' finding the key in params_nested means the other two have it as well.
                If ABKFuncs.params_nested.ContainsKey("SOLTUV_VAARTUS_POLE") Then
                    If ABKFuncs.params_nested("SOLTUV_VAARTUS_POLE").ContainsKey(FieldIndex) Then
                        arr = ABKFuncs.params_nested("SOLTUV_VAARTUS_POLE")(FieldIndex)
                        arr.Add(jrk, True)
                        ABKFuncs.params_nested("SOLTUV_VAARTUS_POLE")(FieldIndex) = arr
                        arr3 = ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_POLE")(FieldIndex)
                        arr4 = ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_POLE")(FieldIndex)
                        arr4.Add(jrk, params_param)
                        arr3.Add(jrk, ChkFieldIndex)
                        ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_POLE")(FieldIndex) = arr3
                        ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_POLE")(FieldIndex) = arr4
                    Else
                        arr3.Add(jrk, ChkFieldIndex)
                        arr4.Add(jrk, params_param)
                        arr.Add(jrk, True)
                        ABKFuncs.params_nested("SOLTUV_VAARTUS_POLE").Add(FieldIndex, arr)
                        ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_POLE").Add(FieldIndex, arr3)
                        ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_POLE").Add(FieldIndex, arr4)
                    End If
                Else
                    arr.Add(jrk, True)
                    arr5.Add(FieldIndex, arr)
                    ABKFuncs.params_nested.Add("SOLTUV_VAARTUS_POLE", arr5)
                    arr3.Add(jrk, ChkFieldIndex)
                    arr4.Add(jrk, params_param)
                    arr1.Add(FieldIndex, arr3)
                    arr2.Add(FieldIndex, arr4)
                    ABKFuncs.dict_dep_field_index.Add("SOLTUV_VAARTUS_POLE", arr1)
                    ABKFuncs.dict_dep_param_list.Add("SOLTUV_VAARTUS_POLE", arr2)
                End If
            Else
                ChkFieldIndex = ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_POLE")(FieldIndex)(jrk)
                params_param = ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_POLE")(FieldIndex)(jrk)
            End If

            ' Compare loop
            For i = 0 To Uni
                Dim ConditionsMet, Result As Integer
                Dim arr_par As String()
                tmp = arr_Params(i)
                ' Only the exact upper-case token NULL is recognised here.
                If String.Compare(tmp, "NULL") = 0 Then
                    If IsDBNull(F.Value(FieldIndex)) Then
                        Compare_Value = 0
                    Else
                        Compare_Value = 1
                    End If
                Else
                    ' A null field doesn't match a non-NULL trigger; the remaining triggers are
                    ' still looked at.
                    If IsDBNull(F.Value(FieldIndex))
                        Continue For
                    Else
                        Select Case FieldType
                            Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSmallInteger, _
                                 esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeOID
                                Compare_Value = CompareNumeric(CDbl(F.Value(FieldIndex)), tmp)
                            Case esriFieldType.esriFieldTypeDate
                                Compare_Value = CompareDate(F.Value(FieldIndex), tmp)
                            Case esriFieldType.esriFieldTypeString
                                Dim regex As New Regex("^" & tmp & "$")
                                Dim match As Match
                                match = regex.Match(F.Value(FieldIndex))
                                If match.Success Then
                                    Compare_Value = 0
                                Else
                                    Compare_Value = 1
                                End If
                            Case Else
                                Return -1
                        End Select
                    End If
                End If
                ' Only the first trigger value that matches decides the result; later trigger
                ' values aren't examined.
                If Compare_Value = 0 Then

                    ConditionsMet = 0
                    For j = 0 To LoopCount - 1

                        arr_par = params_param(j)
                        Result = CompareValues(F, ChkFieldIndex(j), arr_par)
                        If Result = 0 Then
                            ConditionsMet += 1
                        End If
                    Next
                    ' The rule is broken only when the trigger matched and every condition
                    ' returned 0. If any condition differs, the row passes.
                    If ConditionsMet = LoopCount Then     ' All loop's have been validated with valid 
                        Return 1
                    End If

                    Return 0 'Validation OK
                End If
            Next

            Return 0 'Validation OK
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex,F,FieldIndex)
            Return -1
        End Try
    End Function

    ' Check a field value against a calculated expression.
    Public Function ValueDependCalc(F As IRow, Params As ArrayList, Fld As Field) As Integer
        Dim StrParTmp As String
        Dim ParDiff As Double = 0
        Dim DiffSign As String = ""

        Try
            If Fld.FieldIndex = -1 Or Not Params.Count = 1 Then Return -1
            If Not (Fld.FieldType = esriFieldType.esriFieldTypeDouble OrElse Fld.FieldType = esriFieldType.esriFieldTypeInteger OrElse Fld.FieldType = esriFieldType.esriFieldTypeSingle OrElse _
              Fld.FieldType = esriFieldType.esriFieldTypeSmallInteger OrElse Fld.FieldType = esriFieldType.esriFieldTypeOID) Then Return -1
            ' Null values pass.
            If IsDBNull(F.Value(Fld.FieldIndex)) Then Return 0

            StrParTmp = Params(0)(0)

            ' If constant is different to the one in the Expression string:
            If StrParTmp.Contains("<") Then
                Dim tmp() As String
                tmp = StrParTmp.Split(New Char() {"<"c})
                DiffSign = "<"
                StrParTmp = tmp(0)
                ParDiff = EvaluateExpressionString(tmp(1), F)
                If Double.IsNaN(ParDiff) Then
                    Return -1
                End If
            ElseIf StrParTmp.Contains(">") Then
                Dim tmp() As String
                tmp = StrParTmp.Split(New Char() {">"c})
                StrParTmp = tmp(0)
                DiffSign = ">"
                ParDiff = EvaluateExpressionString(tmp(1), F)
                If Double.IsNaN(ParDiff) Then
                    Return -1
                End If
            End If
            ' Else if constant is the same or constant doesn't exists:
            Dim ParTmp As Double = EvaluateExpressionString(StrParTmp, F)
            If Double.IsNaN(ParTmp) Then
                Return -1
            Else
                ' With no limit, or a limit that evaluates to 0, the field must equal the
                ' expression exactly.
                If Not ParDiff = 0 Then
                    If DiffSign = "<" Then
                        If Abs(ParTmp - Convert.ToDouble(F.Value(Fld.FieldIndex))) < ParDiff Then
                            Return 0
                        Else
                            Return 1
                        End If
                    ElseIf DiffSign = ">" Then
                        If Abs(ParTmp - Convert.ToDouble(F.Value(Fld.FieldIndex))) < ParDiff Then
                            Return 1
                        Else
                            Return 0
                        End If
                    End If
                End If
                If ParTmp = Convert.ToDouble(F.Value(Fld.FieldIndex)) Then
                    Return 0
                Else
                    Return 1
                End If
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, Fld.FieldIndex)
            Return -1
        End Try
    End Function

    Public Function ValueDepend(F As IRow, Params As ArrayList, FieldIndex As Integer, FieldType As esriFieldType, p_load As Boolean, jrk As Integer) As Integer
        Dim tmp, ChkFieldName As String
        Dim ChkFieldIndex() As Integer
        Dim LoopCount, i, j As Integer
        Dim params_pair(), arr_Params() As String
        Dim Uni As Integer
        Dim params_param()
        Dim Compare_Value As Integer
        Dim TriggerMatched As Boolean = False
        Dim arr As Dictionary(Of Integer, Boolean) = New Dictionary(Of Integer, Boolean)
        Dim arr1 As Dictionary(Of Integer, Dictionary(Of Integer, Integer())) = New Dictionary(Of Integer, Dictionary(Of Integer, Integer()))
        Dim arr2 As Dictionary(Of Integer, Dictionary(Of Integer, Object())) = New Dictionary(Of Integer, Dictionary(Of Integer, Object()))
        Dim arr3 As Dictionary(Of Integer, Integer()) = New Dictionary(Of Integer, Integer())
        Dim arr4 As Dictionary(Of Integer, Object()) = New Dictionary(Of Integer, Object())
        Dim arr5 As Dictionary(Of Integer, Dictionary(Of Integer, Boolean)) = New Dictionary(Of Integer, Dictionary(Of Integer, Boolean))
        Try
            If FieldIndex = -1 Then Return -1
            ' Same parameter layout as ValueDependNot: trigger values, then pairs of field name
            ' and allowed values.
            If Params.Count< 3 Or Params.Count Mod 2 = 0 Then Return -1

            arr_Params = Params(0)
            Uni= UBound(arr_Params,1)

            LoopCount = (Params.Count - 1) / 2

            ' p_load = False: the parameters are parsed and stored in dictionaries.
            ' p_load = True: the parameters are loaded from the dictionaries.
            If Not p_load Then
                ReDim ChkFieldIndex(LoopCount - 1)
                ReDim params_param(LoopCount - 1)
                For i = 2 To Params.Count - 1 Step 2
                    params_pair = Params(i - 1)
                    If UBound(params_pair,1)<> 0 Then Return -1
                    tmp = UCase(params_pair(0))
                    ChkFieldIndex((i / 2) - 1) = -1
                    For j = 0 To F.Table.Fields.FieldCount - 1
                        ChkFieldName = F.Table.Fields(j).Name.ToUpper
                        If tmp = ChkFieldName Then
                            ChkFieldIndex((i / 2) - 1) = j
                            Exit For
                        End If
                    Next j
                    'Error if the name of the parameter isn't found to field table.

                    If ChkFieldIndex((i / 2) - 1) = -1 Then Return -1
                    params_param((i / 2) - 1) = Params(i)
                Next i
                ' Cached under its own rule key, so it doesn't mix with ValueDependNot's entries
                ' for the same field and jrk.
                If ABKFuncs.params_nested.ContainsKey("SOLTUV_VAARTUS_ON") Then
                    If ABKFuncs.params_nested("SOLTUV_VAARTUS_ON").ContainsKey(FieldIndex) Then
                        arr = ABKFuncs.params_nested("SOLTUV_VAARTUS_ON")(FieldIndex)
                        arr.Add(jrk, True)
                        ABKFuncs.params_nested("SOLTUV_VAARTUS_ON")(FieldIndex) = arr
                        arr3 = ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_ON")(FieldIndex)
                        arr4 = ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_ON")(FieldIndex)
                        arr4.Add(jrk, params_param)
                        arr3.Add(jrk, ChkFieldIndex)
                        ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_ON")(FieldIndex) = arr3
                        ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_ON")(FieldIndex) = arr4
                    Else
                        arr3.Add(jrk, ChkFieldIndex)
                        arr4.Add(jrk, params_param)
                        arr.Add(jrk, True)
                        ABKFuncs.params_nested("SOLTUV_VAARTUS_ON").Add(FieldIndex, arr)
                        ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_ON").Add(FieldIndex, arr3)
                        ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_ON").Add(FieldIndex, arr4)
                    End If
                Else
                    arr.Add(jrk, True)
                    arr5.Add(FieldIndex, arr)
                    ABKFuncs.params_nested.Add("SOLTUV_VAARTUS_ON", arr5)
                    arr3.Add(jrk, ChkFieldIndex)
                    arr4.Add(jrk, params_param)
                    arr1.Add(FieldIndex, arr3)
                    arr2.Add(FieldIndex, arr4)
                    ABKFuncs.dict_dep_field_index.Add("SOLTUV_VAARTUS_ON", arr1)
                    ABKFuncs.dict_dep_param_list.Add("SOLTUV_VAARTUS_ON", arr2)
                End If
            Else
                ChkFieldIndex = ABKFuncs.dict_dep_field_index("SOLTUV_VAARTUS_ON")(FieldIndex)(jrk)
                params_param = ABKFuncs.dict_dep_param_list("SOLTUV_VAARTUS_ON")(FieldIndex)(jrk)
            End If

            TriggerMatched = False
            For i = 0 To Uni
                Dim Result As Integer
                Dim arr_par As String()
                tmp = arr_Params(i)
                ' Here NULL is recognised in any letter case.
                If String.Compare(tmp, "NULL", True) = 0 Then
                    If IsDBNull(F.Value(FieldIndex)) Then
                        Compare_Value = 0
                    Else
                        Compare_Value = 1
                    End If
                Else
                    If IsDBNull(F.Value(FieldIndex))
                        Continue For
                    Else
                        Select Case FieldType
                            Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSmallInteger, _
                                 esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeOID
                                Compare_Value = CompareNumeric(CDbl(F.Value(FieldIndex)), tmp)
                            Case esriFieldType.esriFieldTypeDate
                                Compare_Value = CompareDate(F.Value(FieldIndex), tmp)
                            Case esriFieldType.esriFieldTypeString
                                Dim regex As New Regex("^" & tmp & "$")
                                Dim match As Match
                                match = regex.Match(F.Value(FieldIndex))
                                If match.Success Then
                                    Compare_Value = 0
                                Else
                                    Compare_Value = 1
                                End If
                            Case Else
                                Return -1
                        End Select
                    End If
                End If
                If Compare_Value = 0 Then
                    TriggerMatched = True
                    For j = 0 To LoopCount - 1
                        arr_par = params_param(j)
                        ' The first condition that doesn't return 0 decides, so a -1 from
                        ' CompareValues is passed on as an error rather than a failure.
                        Result = CompareValues(F, ChkFieldIndex(j), arr_par)
                        If Result Then Return Result

                    Next j
                    ' All conditions held for the first matching trigger, so the row passes.
                    Return 0
                End If
            Next i
            If TriggerMatched Then
                Return 1
            Else
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    Public Function ValueUnique(F As IRow, Params As ArrayList, FieldIndex As Integer, FieldType As esriFieldType, nulls_ok As Boolean) As Integer
        Static globaltable As String
        Try
            Dim d As IDataset = F.Table
            Dim value As Object
            If FieldIndex = -1 Then Return -1
            If IsDBNull(F.Value(FieldIndex)) Then
                ' Nulls are never recorded, so any number of them passes when nulls_ok is True.
                If nulls_ok = False Then
                    Return 1
                Else
                    Return 0
                End If
            End If
            If FieldType = esriFieldType.esriFieldTypeSmallInteger OrElse
               FieldType = esriFieldType.esriFieldTypeInteger OrElse
                FieldType = esriFieldType.esriFieldTypeOID Then
                ' Integer types are widened to Long, so the same number from a SmallInteger or
                ' Integer field maps to the same key.
                value = CLng(F.Value(FieldIndex))
            ElseIf FieldType = esriFieldType.esriFieldTypeString Then
                    value = CStr(F.Value(FieldIndex))
            Else
                Return -1
            End If

            ' field_used is cleared whenever the table name differs from the previous call.
            ' Uniqueness therefore holds within one table over consecutive calls, and returning to
            ' a table after another starts over.
            If globaltable <> d.Name Then
                field_used.Clear()
                globaltable = d.Name
            End If

            Try ' A string value that isn't numeric can't be compared to -1.
                ' A numeric string "-1" converts and fails as well.
                If value = -1 Then Return 1           ' Not null but still apparently missing. Not allowed.
            Catch
            End Try
            ' The first occurrence of a value in a field passes and is recorded; every later one fails.
            If field_used.ContainsKey((FieldIndex, value)) Then
                Return 1
            Else
                field_used.Add((FieldIndex, value), True)
            End If
            Return 0
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try
    End Function

    Public Function ValueUniqueGlobal(F As IRow, Params As ArrayList, FieldIndex As Integer, FieldType As esriFieldType) As Integer

        Try
            Dim value As String
            If FieldIndex = -1 Then Return -1
            If FieldType <> esriFieldType.esriFieldTypeSmallInteger And FieldType <> esriFieldType.esriFieldTypeOID And _
               FieldType <> esriFieldType.esriFieldTypeInteger And FieldType <> esriFieldType.esriFieldTypeDouble Then
                Return -1
            End If
            ' Null always fails here, whatever the caller allows in ValueUnique.
            If IsDBNull(F.Value(FieldIndex)) Then Return 1
            value = CStr(F.Value(FieldIndex))
            If CDbl(value) = -1 Then Return 1        ' Not null but still apparently missing. Not allowed
            ' GlobalFieldUsed is shared with ValueUniqueGlobalMinusOneOK and never cleared in this
            ' module. A value used once in any table fails everywhere afterwards.
            If GlobalFieldUsed.ContainsKey(value) Then
                Return 1
            Else
                GlobalFieldUsed.Add(value, True)
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try

    End Function

    Public Function ValueUniqueGlobalMinusOneOK(F As IRow, Params As ArrayList, FieldIndex As Integer, FieldType As esriFieldType) As Integer
        Try
            Dim value As String
            If FieldIndex = -1 Then Return -1
            If FieldType <> esriFieldType.esriFieldTypeSmallInteger And FieldType <> esriFieldType.esriFieldTypeOID And
               FieldType <> esriFieldType.esriFieldTypeInteger And FieldType <> esriFieldType.esriFieldTypeDouble Then
                Return -1
            End If
            If IsDBNull(F.Value(FieldIndex)) Then Return 1
            value = CStr(F.Value(FieldIndex))
            ' -1 passes and isn't recorded, so any number of rows may hold it.
            If CDbl(value) = -1 Then Return 0        ' Not null but still apparently missing. 
            If GlobalFieldUsed.ContainsKey(value) Then
                Return 1
            Else
                GlobalFieldUsed.Add(value, True)
                Return 0
            End If
        Catch abex As ABException
            Throw
        Catch ex As System.Exception
            ReportError(ex, F, FieldIndex)
            Return -1
        End Try

    End Function

End Module
