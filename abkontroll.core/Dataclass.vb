' Defines the shared data types for the checker and the text report writer. TestError records one
' failed check on one feature, with the field value both as text and as a raw object, plus the
' points where the error lies. Field keeps a fixed array of Test references with a running count,
' and FeatureClass maps field names to those Field objects and caches field indexes. Report must
' be started before anything reaches the file; its message methods quietly skip writing while no
' stream is open. Viga with type "E" closes the file and throws ABException, and Start and Viga
' pass that exception on unchanged.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.geometry
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO

Public Class TestError
    Public ID As String
    Public ObjClassName As String
    Public FieldName As String
    Public FieldValue As String
    Public FieldType As esriFieldType
    Public FieldV As Object
    Public Changer As String
    Public Test As String
    Public ObjectRef As IFeature
    Public ErrorLocations As List(Of IPoint)

    Public Sub New(IDStr As String, FCName As String, FldName As String, FldValStr As String, FldV As Object, FldType As esriFieldType, ChangerStr As String, TestStr As String, ErrObj As IFeature, ErrorLoc As List(Of IPoint))
        ID = IDStr
        ObjClassName = FCName
        FieldName = FldName
        FieldValue = FldValStr
        Me.FieldV = FldV
        Me.FieldType = FldType
        Me.Test = TestStr
        Changer = ChangerStr
        ObjectRef = ErrObj
        ErrorLocations = ErrorLoc
    End Sub
End Class
Public Class Test
    Public Name As String
    Public OK As Boolean
    Public Params As ArrayList
End Class
Public Class Field
    Const MAX_TESTS As Integer = 50 'enamTeste lihtsalt pole täna

    Public FieldName As String
    Public FieldIndex As Integer = -1
    Public FieldType As esriFieldType = esriFieldType.esriFieldTypeInteger

    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 51 slots (0 to 50), and slots at TestCnt and
    ''' beyond stay Nothing.
    ''' </summary>
    Private PrivateTests() As Test = New Test(MAX_TESTS) {}

    Private TestCnt As Integer = 0

    'Test property is actually array of tests on fields
    Public Property Tests As Object
        Set
        End Set
        Get
            ' Returns the live array typed as Object, so callers must cast it and should read only
            ' the first TestCount entries. The empty setter makes any assignment to Tests have no
            ' effect.
            Return (PrivateTests)
        End Get
    End Property

    'Maximum number of tests on field
    Public Property MaxTestCount As Integer
        Set
        End Set
        Get
            ' Reports 50, although the array has 51 slots.
            Return (MAX_TESTS)
        End Get
    End Property

    'Number of tests on field
    Public Property TestCount As Integer
        Set
        End Set
        Get
            ' TestCnt is also the next free index that AddTest writes to.
            Return (TestCnt)
        End Get
    End Property

    'Adds new test ref on list, no duplicate check
    'Parameters - ref to tests
    'Return - n/a
    Public Sub AddTest(ByRef Tst As Test)
        ' There is no bounds check, so writing past the last slot throws IndexOutOfRangeException.
        ' After SetTests, TestCnt equals the array length, so the next AddTest already falls
        ' outside the array.
        PrivateTests(TestCnt) = Tst
        ' Sets OK on the caller's own Test object, because only the reference is stored.
        PrivateTests(TestCnt).OK = True
        TestCnt = TestCnt + 1
    End Sub

    'Places tests on regarding field
    'Parameters - ref to array of tests
    'Return - n/a
    Public Sub SetTests(ByRef Tsts() As Test)
        ' Adopts the caller's array itself and counts every slot. For example, a 3-element array
        ' gives TestCount 3, even if some slots are Nothing.
        PrivateTests = Tsts
        TestCnt = Tsts.Count
    End Sub

    Public Sub New()
        FieldName = ""
    End Sub

    'Make shallow copy of object
    'Return - Field object sharing the test array
    Public Function Clone() As Field
        ' The clone has its own TestCnt but shares PrivateTests. An AddTest on one copy writes
        ' into the array the other copy also reads, while that copy's count stays the same.
        Return CType(MemberwiseClone(), Field)
    End Function
End Class
Public Class FeatureClass

    Public c As IFeatureClass = Nothing
    Public FeatureClassName As String = ""
    Public FeatureClassTrueName As String = Nothing
    Public FeatureClassFilter As String = ""
    Public Fields As New Dictionary(Of String, Field)

    ''' <summary>
    ''' A value of -1 marks an index that has not been resolved.
    ''' </summary>
    Public LengthIndex As Integer = -1
    Public AreaIndex As Integer = -1
    Public IDFieldIndex As Integer = -1
    Public ChangerNameIndex As Integer = -1
End Class
Public Class Report
    Private RepFile As String
    Private OutStream As StreamWriter = Nothing

    Public Sub Start(StartTime As DateTime)
        Dim FileStream As FileStream
        Try
            ' If a stream is already open, Start reuses it and only appends another header line.
            If OutStream Is Nothing Then
                If ABKFuncs.Conf.ReportDateName Then
                    Dim ReportExt As String
                    ReportExt = System.IO.Path.GetExtension(ABKFuncs.Conf.ReportFileName)
                    RepFile = System.IO.Path.GetFileNameWithoutExtension(ABKFuncs.Conf.ReportFileName)
                    ' Uses DateTime.Now, not StartTime. For example, "report.log" becomes
                    ' "report_yyyyMMdd.log" in ReportDir, filled in with the current date.
                    RepFile = RepFile & "_" & DateTime.Now.ToString("yyyyMMdd")
                    RepFile = Path.Combine(ABKFuncs.Conf.ReportDir, RepFile & ReportExt)
                Else
                    RepFile = Path.Combine(ABKFuncs.Conf.ReportDir, ABKFuncs.Conf.ReportFileName)
                End If
                ' FileMode.Create overwrites any existing file, so a second run with the same name
                ' replaces the earlier report.
                FileStream = New FileStream(RepFile, FileMode.Create, FileAccess.Write)
                OutStream = New StreamWriter(FileStream)
            End If
            ' The header line holds ">", the date, the time, the program name and the assembly
            ' version as Major.Minor.Build.
            Dim ExecAss As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            ''START
            OutStream.WriteLine("> {0} {1} {2} {3}.{4}.{5}", FormatDateTime(StartTime, DateFormat.ShortDate),
                                FormatDateTime(StartTime, DateFormat.LongTime), "ABKontroll",
                                 ExecAss.GetName.Version.Major, ExecAss.GetName.Version.Minor, ExecAss.GetName.Version.Build)

        Catch ex As ABException
            Throw
        Catch ex As Exception
            ' Any other failure, such as a bad path or denied access, goes through Viga with type
            ' "E", which throws ABException.
            Viga(String.Format("Viga raportifaili '{0}' avamisel!", RepFile), "E")
        End Try
    End Sub 'Creates and opens report file

    Public Sub Finish()
        MessageWithTime(" Lõpp hea, kõik hea.")

        ' Needs Start to have opened the stream. Unlike CloseFile, it leaves OutStream set after
        ' closing.
        OutStream.Close()
    End Sub 'Terminates report

    Public Sub Message(Message As String, ParamArray Args() As String)
        Dim Result As String
        ' Formatting happens even when no file is open, so a malformed format string throws either
        ' way.
        Result = String.Format(Message, Args)
        If OutStream IsNot Nothing Then
            OutStream.WriteLine(" {0}", Result)
        End If
    End Sub 'Writes message without timestamp

    Public Sub TypedMessage(Message As String, MsgType As String, ParamArray Args As String())
        Dim Result As String
        Result = String.Format(Message, Args)
        If OutStream IsNot Nothing Then
            ' The file line is tab-separated. The console gets only the type code, with no
            ' newline, as a progress mark.
            OutStream.WriteLine("{0}{1}{2}", MsgType, vbTab, Result)
            If Not ABKFuncs.Silent Then
                Console.Write(MsgType)
            End If
        End If
    End Sub ' Kirjutab teate ilma kellaajata ja viga või hoiatus koodiga

    Public Sub MessageWithTime(Message As String, ParamArray Args() As String)
        Dim Result As String
        Result = String.Format(Message, Args)
        If OutStream IsNot Nothing Then
            OutStream.WriteLine(" {0} {1}", System.DateTime.Now, Result)
        End If
    End Sub 'Writes message with timestamp

    Public Sub Flush()
        If OutStream IsNot Nothing Then
            OutStream.Flush()
        End If
    End Sub 'Flushes buffer if any

    Public Sub CloseFile()
        If OutStream IsNot Nothing Then
            OutStream.Close()
            ' Resetting to Nothing lets a later Start open a new file.
            OutStream = Nothing
        End If
    End Sub 'Closes report file (may be reopened later)

    Public Sub Viga(Message As String, Optional MsgType As String = "E")
        Try
            If OutStream IsNot Nothing Then
                OutStream.WriteLine(String.Format("VIGA! {0} {1} - {2}", MsgType, DateTime.Now, Message))
            End If
            If Not ABKFuncs.Silent Then
                Console.Write("@")
            End If
            ' UCase makes "e" critical as well. The file is closed before the throw, so the lines
            ' already written reach the disk.
            If UCase(MsgType) = ("E") Then
                Console.WriteLine()
                Console.WriteLine(" {0}", Message)
                CloseFile()
                Throw New ABException(String.Format("Kriitiline viga: {0}", Message))
            End If
            ' When no report is open, a non-critical message goes to the console instead.
            If OutStream Is Nothing Then
                Console.WriteLine()
                Console.WriteLine(" {0} - {1}", Message, MsgType)
            End If
        Catch ex As ABException
            Throw
        Catch ex As Exception
            Console.WriteLine("Viga vea raporteerimisel!")
            Console.WriteLine("PAANIKA!")
            Console.WriteLine(ex.StackTrace)
            Throw New ABException("Eriti kriitiline viga: viga vea raporteerimisel!" + vbCrLf + "Ürita" +
                                 "ti raporteerida viga " + vbCrLf + Message + vbCrLf +
                                  "Ootamatult juhtus hoopis: " + vbCrLf + ex.StackTrace)
        End Try
    End Sub ' Erista viga: MsgType=E kriitiline viga (Exception), muidu hoiatus

End Class
Public Class TestParams
    Public FeatureClass As IFeatureClass = Nothing
    Public FeatureClassName As String = ""
    Public LengthIndex As Integer = -1
    ''' <summary>
    ''' Unlike the other indexes here, AreaIndex starts at 0, not -1.
    ''' </summary>
    Public AreaIndex As Integer
    Public IDFieldIndex As Integer = -1
    Public FeatureClassFilter As String = ""
    Public Tests As New Collection

    ''' <summary>
    ''' With a private constructor, TestParams cannot be created outside the class.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
