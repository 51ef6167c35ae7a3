' Runs a command-line check of a geodatabase against a parameter file and writes error reports.
' Main parses arguments with CmdLine and finds the parameter file. It then binds the ArcGIS
' runtime and licence and lets command-line values override ABKFuncs.Conf. It opens an MDB, GDB or
' SDE workspace chosen by the name's last three letters and runs ABKFuncs.ProcessFeatureClass for
' each configured feature class that passes the -n and -a filters. ABKFuncs.Silent is state shared
' by argument parsing, progress output and Main. Main ends through ReturnExitCode: the total error
' count on success, -1 on ABException and -2 on any other exception.
Imports System.Reflection

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry

Module AbKontroll

    ' Käsurea parameetrite klass
    Public Class CmdLine
        ''' <summary>
        ''' Filters hold lowercase names split on commas, so "-n Roads,Rivers" gives
        ''' {"roads","rivers"}; Nothing means that filter is off.
        ''' </summary>
        Public FCFilter As String() = Nothing
        Public AttrFilter As String() = Nothing

        ''' <summary>
        ''' The last bare argument that is not an option value; it stays Nothing when none is given,
        ''' and FindConfig then falls back to the default name.
        ''' </summary>
        Public ParamFileName As String = Nothing
        ''' <summary>
        ''' These stay Nothing unless their option is given, which is how Main decides whether to
        ''' override the parameter-file values; all are stored lowercased.
        ''' </summary>
        Public FileName As String = Nothing
        Public ReportDir As String = Nothing
        Public ReportFileName As String = Nothing

        ''' <summary>
        ''' Scans arguments left to right, so -v silences only later errors and a repeated option
        ''' keeps its last value.
        ''' </summary>
        Public Sub Parse(ByVal CmdLine As String())
            Dim PrevParam As String

            Try
                For i = LBound(CmdLine) To UBound(CmdLine)
                    ' Options are matched after lowercasing, so "-F" and "/f" both select the
                    ' database option.
                    If Left(CmdLine(i), 1) = "-" Or Left(CmdLine(i), 1) = "/" Then
                        Select Case CmdLine(i).ToLower
                            Case "-v", "/v" ' Vaikne tegutsemine
                                ABKFuncs.Silent = True
                            Case "-i", "/i", "-?", "/?" ' Kuva abiinfo
                                PrintUsage()
                                ' ReturnExitCode ends the process, so the remaining arguments are
                                ' never parsed.
                                ReturnExitCode(0)
                            Case "-a", "/a" ' Valitud atribuudid
                                Try
                                    ' The value is read from the next argument; when the option is
                                    ' last, the index is out of range and the catch prints usage
                                    ' and exits with -1.
                                    AttrFilter = Split(CmdLine(i + 1).ToLower, ",")
                                Catch ex As Exception
                                    PrintUsage()
                                    ReturnExitCode(-1)
                                End Try
                            Case "-n", "/n" ' Valitud nähtusklassid
                                Try
                                    FCFilter = Split(CmdLine(i + 1).ToLower, ",")
                                Catch ex As Exception
                                    PrintUsage()
                                    ReturnExitCode(-1)
                                End Try
                            Case "-f", "/f" ' Kontrollitav geoandmebaas
                                Try
                                    FileName = CmdLine(i + 1).ToLower
                                Catch ex As Exception
                                    PrintUsage()
                                    ReturnExitCode(-1)
                                End Try
                            Case "-rf", "/rf" ' Raporti failinimi
                                Try
                                    ReportFileName = CmdLine(i + 1).ToLower
                                Catch ex As Exception
                                    PrintUsage()
                                    ReturnExitCode(-1)
                                End Try
                            Case "-rk", "/rk" ' Raportite kataloog
                                Try
                                    ReportDir = CmdLine(i + 1).ToLower
                                Catch ex As Exception
                                    PrintUsage()
                                    ReturnExitCode(-1)
                                End Try
                            Case Else
                                ' In silent mode an unknown option is ignored and parsing goes on.
                                ' Otherwise it prints usage and exits with -1, as a missing value
                                ' does. Because -v is handled in argument order, it only silences
                                ' options that come after it.
                                If Not ABKFuncs.Silent Then
                                    System.Console.Write("Vigane parameeter: {0}" & vbCrLf & vbCrLf, CmdLine(i))
                                    PrintUsage()
                                    ReturnExitCode(-1)
                                End If
                        End Select
                    ElseIf i > 0 Then
                        ' A bare argument directly after a value-taking option is that option's
                        ' value, not the parameter file. For "-f base.gdb conf.ini", "base.gdb" is
                        ' skipped because "-f" precedes it, and "conf.ini" becomes ParamFileName.
                        PrevParam = CmdLine(i - 1).ToLower
                        If PrevParam <> "-a" And PrevParam <> "/a" And _
                             PrevParam <> "-n" And PrevParam <> "/n" And _
                             PrevParam <> "-f" And PrevParam <> "/f" And _
                             PrevParam <> "-rf" And PrevParam <> "/rf" And _
                             PrevParam <> "-rk" And PrevParam <> "/rk" Then
                            ParamFileName = CmdLine(i)
                        End If
                    Else
                        ' At index 0 there is no previous argument, so a leading bare argument is
                        ' always taken as the parameter file.
                        ParamFileName = CmdLine(i)
                    End If
                Next
            Catch ex1 As ABException
                ' ABException passes through unchanged so the generic handler below does not
                ' report it a second time.
                Throw
            Catch ex As System.Exception
                Dim st As New StackTrace(ex, True)
                ' Takes the outermost frame of the exception's trace, the method that caught it.
                ' The file name and line number come out empty or zero when no debug symbols are
                ' present.
                Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                System.Console.WriteLine(String.Format("Viga käsurea parameetrite töötlemisel '{0}. Viga failis {1}, rida number {2} : {3}", sf.GetMethod(), sf.GetFileName(), sf.GetFileLineNumber(), ex.Message))
                ReturnExitCode(-1)
            End Try
        End Sub

        Private Sub PrintUsage()
            Dim Asm As Assembly = Assembly.GetExecutingAssembly()
            ' Shows only major.minor.build of the assembly version; the revision is left out.
            System.Console.WriteLine("{0} {1}.{2}.{3}", Asm.GetName().Name, Asm.GetName().Version.Major, Asm.GetName().Version.Minor, Asm.GetName().Version.Build)
            System.Console.WriteLine("Geoandmebaasi kontrollija")
            System.Console.WriteLine(FileVersionInfo.GetVersionInfo(Asm.Location).LegalCopyright & vbCrLf)
            System.Console.WriteLine("Kasutamine:")
            System.Console.WriteLine(Asm.GetName().Name & " [-v|-i] [-n kl1,...] [-f baas] [-rk kataloog] [-rf fail] [param_fail]")
            System.Console.WriteLine(vbTab + "-v" & vbTab & "Vaikne tegutsemine, ekraanile midagi ei kuvata.")
            System.Console.WriteLine(vbTab + "-i" & vbTab & "Pisikese abiinfo kuvamine.")
            System.Console.WriteLine(vbTab + "-f baas" & vbTab & "Kontrollitav geoandmebaas (SDE/GDB/MDB).")
            System.Console.WriteLine(vbTab + "-n kl1,kl2,..." & vbTab & "Ainult valitud nähtusklasside kontrollimine.")
            System.Console.WriteLine(vbTab + "-a v1,v2,..." & vbTab & "Ainult valitud atribuutide kontrollimine.")
            System.Console.WriteLine(vbTab + "-rk kataloog" & vbTab & "Raportite kataloog.")
            System.Console.WriteLine(vbTab + "-rf fail" & vbTab & "Raporti failinimi.")
            System.Console.WriteLine(vbTab + "param_fail" & vbTab & "Parameetrite faili nime ja asukoha osutamine." & vbCrLf & vbTab + vbTab + "Vaikimisi abkontroll.ini programmi kataloogis.")
        End Sub

    End Class

    <STAThread>
    Public Sub Main(ByVal args As String())

        Dim DataWS As IWorkspace = Nothing
        Dim WSName As String = Nothing
        Dim WS As IFeatureWorkspace = Nothing
        Dim LogWS As IFeatureWorkspace = Nothing
        Dim i As Integer
        Dim CmdLine As CmdLine
        ' Captured before any work so that the reported elapsed time covers the whole run,
        ' including parsing and opening the workspace.
        Dim StartTime As Date = Now

        Try
            Dim fc As FeatureClass
            Dim ErrNr As Integer = 0

            ' Reset before parsing so that only a -v on this command line turns silent mode on.
            ABKFuncs.Silent = False

            ' Käsurea andmete töötlemine
            CmdLine = New CmdLine
            CmdLine.Parse(args)

            ' The resolved full path replaces the raw argument, so later reads use an absolute
            ' name.
            CmdLine.ParamFileName = FindConfig(CmdLine.ParamFileName)
            If CmdLine.ParamFileName Is Nothing Then
                ABKFuncs.Rep.Viga("Ei suuda avada parameetrite faili '" + CmdLine.ParamFileName + "'!", "E")
            End If

            ' Initsialiseerime ArcGIS tarkvarakomponendid
            RuntimeManager.Bind(ProductCode.Desktop)

            ' Kontrollime ArctGIS Desktop litsentsi
            If Not LicenceInitializer.InitializeApplication() Then
                LicenceInitializer.ShutdownApplication()
                ABKFuncs.Rep.Viga("Viga ArcGIS litsentsi hankimisel", "E")
            End If

            ' Loe sisse parameetrite fail
            ABKFuncs.Conf.Read(CmdLine.ParamFileName, False)

            ' Käsureal märgitud geoandmebaas kirjutab üle faili parameetrite vaikimisi väärtuse
            If Not (CmdLine.FileName Is Nothing) Then
                WSName = CmdLine.FileName
            Else
                WSName = ABKFuncs.Conf.FileName
            End If

            ' Käsurea parameetrid asendavad konfifaili parameerette
            If Not (CmdLine.ReportFileName Is Nothing) Then
                ABKFuncs.Conf.ReportFileName = CmdLine.ReportFileName
            End If
            If Not (CmdLine.ReportDir Is Nothing) Then
                ABKFuncs.Conf.ReportDir = CmdLine.ReportDir
            End If
            ' Checked after the overrides are applied, so a -rk value is the directory that must
            ' exist.
            If Not System.IO.Directory.Exists(ABKFuncs.Conf.ReportDir) Then
                ABKFuncs.Rep.Viga("Vigane (mitteeksisteeriv) raportikataloog '" + ABKFuncs.Conf.ReportDir + "'!", "E")
            End If

            ' Initsialiseerime raporteerimise
            ABKFuncs.Rep.Start(StartTime)

            If Not ABKFuncs.Silent Then
                System.Console.WriteLine(">")
            End If

            ' Vearuumi geodatabase
            If ABKFuncs.Conf.ReportErrObjFile <> "" Then
                ' Error objects go to a separate geodatabase in the report directory only when the
                ' parameter file names one. Otherwise LogWS stays Nothing and the GDB export below
                ' is skipped.
                LogWS = ABKOntroll_export.CreateErrObjGDBase(ABKFuncs.Conf.ReportDir, ABKFuncs.Conf.ReportErrObjFile)
            Else
                LogWS = Nothing
            End If

            ' Kontrollime geoandmebaasi nime
            If WSName Is Nothing OrElse WSName = "kala" Then
                ABKFuncs.Rep.Viga("Kontrollitav geoandmebaas ei ole määratud!", "E")
            End If

            ' The type comes from the last three letters of the name, so "D:\data\base.gdb" gives
            ' "GDB". A name with a trailing path separator ends in other characters and falls into
            ' Case Else.
            Dim WSType As String = Right(WSName.ToUpper(), 3)

            Select Case WSType

                Case "MDB" ' MDB geoandmebaas
                    ' The open helpers report failures only as warnings and return Nothing, so the
                    ' fatal error for each type is raised here.
                    DataWS = OpenMDBWorkspace(WSName)
                    If DataWS Is Nothing Then
                        ABKFuncs.Rep.Viga("MDB geoandmebaasiga '" + WSName + "' ei saada ühendust!", "E")
                    End If
                    ABKFuncs.Rep.Message("Geoandmebaas (MDB): {0}", WSName)
                Case "GDB" ' GDB geoandmebaas
                    DataWS = OpenGDBWorkspace(WSName)
                    If DataWS Is Nothing Then
                        ABKFuncs.Rep.Viga("GDB geoandmebaasiga '" + WSName + "' ei saada ühendust!", "E")
                    End If
                    ABKFuncs.Rep.Message("Geoandmebaas (GDB): {0}", WSName)
                Case "SDE"
                    DataWS = OpenSDEWorkspaceFromFile(WSName)
                    If DataWS Is Nothing Then
                        ABKFuncs.Rep.Viga("SDE serveriga (ühendusfail '" + WSName + "') ei saada ühendust!", "E")
                    Else
                        ABKFuncs.Rep.Message("Geoandmebaas (SDE): {0} ", WSName)
                        ' Adds the server, database, client and version line for SDE connections
                        ' only.
                        ABKFuncs.Rep.Message(WSConnectionParameters(DataWS), WSName)
                    End If
                Case Else
                    DataWS = Nothing
                    ABKFuncs.Rep.Viga("Tundmatu geoandmebaasi tüüp '" + WSType + "', ei oska sellega midagi peale hakata", "E")
            End Select

            ' Tabelite, klasside ja vaadete nimede leidmine
            ABKFuncs.FindNamesInWS(DataWS)

            ' The assignment queries the same workspace object for its feature-workspace
            ' interface, which ProcessFeatureClass needs.
            WS = DataWS

            ' Teeme nähtusklasside atribuutide loendi enda jaoks, baasi ühegi klassi vigade väljastamine mõjutamata
            Dim flds As Dictionary(Of String, Field)

            ' Kontrolli suvalise lisaväärtuse alusel

            If Not CmdLine.AttrFilter Is Nothing AndAlso ABKFuncs.gen_fields IsNot Nothing Then
                ' The loop runs over a copy because removing keys from a Dictionary while
                ' enumerating it throws. Keys are lowercased before comparison because the filter
                ' values are lowercase and array Contains is case-sensitive.
                flds = New Dictionary(Of String, Field)(ABKFuncs.gen_fields)
                ' Jätame välja ainult need, mida vaja
                For Each ky In flds.Keys
                    If Not CmdLine.AttrFilter.Contains(ky.ToLower) Then
                        ABKFuncs.gen_fields.Remove(ky)
                    End If
                Next
            End If

            ' Loome nähtusklassid
            For i = 0 To ABKFuncs.Conf.FeatureClassCount - 1

                ' Võtame käsitlusele i-nda nähtusklassi
                fc = ABKFuncs.Conf.FeatureClasses(i)

                ' The -n filter compares lowercased class names, so "-n Roads" matches a class
                ' configured as "ROADS".
                If Not CmdLine.FCFilter Is Nothing Then
                    ' Töötleme ainult valitud klasse
                    If Not CmdLine.FCFilter.Contains(fc.FeatureClassName.ToLower) Then
                        Continue For
                    End If
                End If

                ' Kontrolli suvalise lisaväärtuse alusel

                If Not CmdLine.AttrFilter Is Nothing AndAlso fc.Fields IsNot Nothing Then
                    ' Same copy-then-remove pattern as for the general fields, here trimming this
                    ' class's own field list.
                    flds = New Dictionary(Of String, Field)(fc.Fields)
                    ' Jätame välja ainult need, mida vaja
                    For Each ky In flds.Keys
                        If Not CmdLine.AttrFilter.Contains(ky.ToLower) Then
                            fc.Fields.Remove(ky)
                        End If
                    Next
                End If

                ' A class is skipped only when both its own field list and the general field list
                ' exist and the -a filter has emptied both. If either list is missing or still has
                ' entries, the class is checked.
                If fc.Fields Is Nothing OrElse fc.Fields.Count <> 0 OrElse
                   ABKFuncs.gen_fields Is Nothing OrElse ABKFuncs.gen_fields.Count <> 0 Then

                    If Not ABKFuncs.Silent Then
                        Console.WriteLine(fc.FeatureClassName & " " & fc.FeatureClassFilter)
                    End If
                    ' ProgressCbk is called as rows are processed; the third argument is passed as
                    ' Nothing here.
                    Dim Errors As List(Of TestError) = ABKFuncs.ProcessFeatureClass(WS, fc, Nothing, AddressOf ProgressCbk)

                    ' A Nothing result is reported as zero errors.
                    ABKFuncs.Rep.Message("{0} kontrollimine lõpetatud ({1} viga).", fc.FeatureClassTrueName, If(Errors Is Nothing, 0, Errors.Count).ToString())
                    ' Flushing after each class puts partial results into the report even if a
                    ' later class fails.
                    ABKFuncs.Rep.Flush()

                    If Not ABKFuncs.Silent Then
                        Console.WriteLine()
                    End If

                    ' Kontrollime, kas vigu eksisteerib ning kas logimise tabel või geoandmebaas. eksisteerib üldse
                    If Not (Errors Is Nothing) AndAlso Errors.Count > 0 Then

                        ' Suurendame vigade koguarvu
                        ErrNr += Errors.Count

                        ' Loome nähtusklassi nime, mis vastab vearuumi failinime piirangule ja salvestame vead
                        Dim ClassName As String = ABKFuncs.ExpandFCName(fc.FeatureClassTrueName, DataWS.Type)

                        ' Lisame vearuumi nimele nähtusklassi filtri nime, millest lõimitakse safe faili/tabeli nimi
                        If Not String.IsNullOrWhiteSpace(fc.FeatureClassFilter) Then _
                            ClassName &= "_" + String.Join("_", fc.FeatureClassFilter.Split(System.IO.Path.GetInvalidFileNameChars()))

                        ' CSV and GDB exports are independent; either, both or neither may run for
                        ' the same error list.
                        If ABKFuncs.Conf.CSVReport Then
                            ABKOntroll_export.WriteErrorsToCSV(ClassName, Errors)
                        End If

                        If Not LogWS Is Nothing Then
                            ABKOntroll_export.WriteErrorsToGDB(LogWS, ClassName, Errors)
                        End If
                    End If

                End If

            Next

            ABKFuncs.Rep.Message("Kokku leitud {0} viga.", ErrNr.ToString())

            ABKFuncs.Rep.Message("Aega kulus {0}", (Now - StartTime).Duration.ToString())

            ABKFuncs.Rep.Finish()

            If Not ABKFuncs.Silent Then
                Console.WriteLine("OK ({0} viga)", ErrNr)
            End If

            ' The exit code is the number of errors found, so 0 means the database passed every
            ' check.
            ReturnExitCode(ErrNr)

        Catch ex As ABException
            ' An ABException has already been reported where it was raised, so it only sets the
            ' exit code.
            ReturnExitCode(-1)
        Catch ex As System.Exception

            Dim st As New StackTrace(ex, True)

            ' Other exceptions are reported with their message and full stack trace, then the run
            ' exits with -2.
            ABKFuncs.Rep.Viga(String.Format("Viga! {1}{0}{2}", Environment.NewLine, ex.Message, st.ToString()), "E")

            ReturnExitCode(-2)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one dot per thousand rows: for counters 1 to 2500, dots appear at 1000 and 2000.
    ''' </summary>
    Private Sub ProgressCbk(Obj As IRow, Counter As Int64)

        If Not ABKFuncs.Silent AndAlso Counter Mod 1000 = 0 Then
            Console.Write(".")
        End If

    End Sub

    ''' <summary>
    ''' Releases COM before ending the process. Environment.Exit does not return, so no code after a
    ''' call to this method runs.
    ''' </summary>
    Sub ReturnExitCode(ByVal ExitCode As Integer)

        CoUninitialize()

        Environment.Exit(ExitCode)

    End Sub

    ' Parameetrite faili leidmine
    Private Function FindConfig(FileName As String) As String
        Dim FullFileName As String
        FindConfig = Nothing

        Try
            If FileName Is Nothing Then
                FullFileName = "abkontroll.ini"
            Else
                FullFileName = FileName
            End If

            If System.IO.File.Exists(FullFileName) Then
                FindConfig = System.IO.Path.GetFullPath(FullFileName)
            Else
                ' Proovime praegust kausta
                Dim testName = System.IO.Path.Combine(CurDir(), FullFileName)
                If System.IO.File.Exists(testName) Then
                    FindConfig = System.IO.Path.GetFullPath(testName)
                Else
                    ' Proovime programmi kausta
                    testName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), FullFileName)
                    If System.IO.File.Exists(testName) Then
                        FindConfig = System.IO.Path.GetFullPath(testName)
                    Else
                        ' The message names the current directory, although the program directory
                        ' was searched too.
                        ABKFuncs.Rep.Viga(String.Format("Ei suuda leida parameetrite faili '{0}' kataloogis '{1}'!", FullFileName, CurDir()), "E")
                    End If
                End If

            End If

        Catch ex1 As ABException
            Throw

        Catch ex As System.Exception

            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)

            ' Only the line number is taken from the frame here; unlike the other handlers, the
            ' file name of the failing frame is not included.
            ABKFuncs.Rep.Viga(String.Format("AbKontroll: Viga parameetrite faili '{0}' leidmisel: rida number {1} : {2}", FileName, sf.GetFileLineNumber(), ex.Message), "E")
        End Try

    End Function

    Function OpenSDEWorkspaceFromFile(ByVal ConnectionFileName As String) As IWorkspace

        Dim SDEWorkspaceFactory As IWorkspaceFactory
        Dim Workspace As IWorkspace

        Try

            ' The factory opens a saved connection file; the 0 window handle means no dialog is
            ' owned by a window.
            SDEWorkspaceFactory = New SdeWorkspaceFactoryClass()

            ' Connection failures are caught below, reported as a warning and turned into Nothing
            ' for Main to handle.
            Workspace = SDEWorkspaceFactory.OpenFromFile(ConnectionFileName, 0)

        Catch ex1 As ABException
            Throw

        Catch ex As System.Exception

            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)

            ABKFuncs.Rep.Viga(String.Format("Viga ArcSDE ühenduse loomisel failis '{0}', rida number {1} : {2}", sf.GetFileName, sf.GetFileLineNumber, ex.Message), "W")

            Workspace = Nothing

        End Try

        Return Workspace

    End Function

    ' Avab personaalse geoandmebaasi ja tagastab selle tööruumi
    Function OpenMDBWorkspace(ByVal FileName As String) As IWorkspace

        Dim Workspace As IWorkspace

        Try

            Workspace = Nothing

            ' The Access workspace factory opens personal geodatabases stored as .mdb files.
            Dim Factory As IWorkspaceFactory = New AccessWorkspaceFactoryClass()

            Workspace = Factory.OpenFromFile(FileName, 0)

        Catch ex1 As ABException
            Throw

        Catch ex As System.Exception

            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)

            ABKFuncs.Rep.Viga(String.Format("Viga personaalse geoandmebaasiga (MDB) ühenduse loomisel failis '{0}', rida number {1} : {2}", sf.GetFileName, sf.GetFileLineNumber, ex.Message), "W")

            Workspace = Nothing

        End Try

        Return Workspace

    End Function

    ' Avab failipõhise geoandmebaasi ja tagastab selle tööruumi
    Function OpenGDBWorkspace(ByVal FileName As String) As IWorkspace
        Dim Workspace As IWorkspace = Nothing

        Const WorkspaceFactoryProgID As String = "esriDataSourcesGDB.FileGDBWorkspaceFactory"

        ' The factory is created from its ProgID outside the Try. A failure here is not turned
        ' into Nothing but reaches Main's generic handler, which exits with -2.
        Dim Factory = CType(CreateObject(WorkspaceFactoryProgID), IWorkspaceFactory)

        Try

            Workspace = Factory.OpenFromFile(FileName, 0)

        Catch ex1 As ABException
            Throw

        Catch ex As System.Exception

            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)

            ABKFuncs.Rep.Viga(String.Format("Viga failipõhise geoandmebaasiga (GDB) ühenduse loomisel failis '{0}', rida number {1} : {2}", sf.GetFileName, sf.GetFileLineNumber, ex.Message), "W")

            Workspace = Nothing

        End Try

        Return Workspace

    End Function

    ' Tagastab geodaatabasi ühendusparameetrid
    Function WSConnectionParameters(ByVal WS As IWorkspace) As String

        If WS Is Nothing Then
            WSConnectionParameters = ""
        Else

            ' Andmebaasi klient
            Dim DBClient = WS.ConnectionProperties.GetProperty("dbclient").ToString()
            ' Ühendushost
            Dim DBServer = WS.ConnectionProperties.GetProperty("server").ToString()
            ' Versioon
            Dim DBVersion = WS.ConnectionProperties.GetProperty("version").ToString()
            Dim DBName As String
            Try
                ' Andmebaasi nimi, PG puhul exceptioni ei visata
                DBName = WS.ConnectionProperties.GetProperty("database").ToString()
            Catch ex As System.Exception
                DBName = ""
            End Try

            ' For example, host "srv", database "gis", client "sqlserver" and version
            ' "sde.DEFAULT" give "Server: srv/gis/ (sqlserver) --- sde.DEFAULT".
            WSConnectionParameters = String.Format("Server: {0}/{1}/ ({2}) --- {3}", DBServer, DBName, DBClient, DBVersion)

        End If

    End Function
End Module
