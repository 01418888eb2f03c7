Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>
''' Runs the programs as a user would: OwsSolrara.exe (and the stand-ins in stubs/) as Mono
''' processes, each OwsSolrara run in its own copy of the program folder with its own HOME, so
''' that auxiliary.config, the Log folder and the registry are the test's.
''' </summary>
Public Class OwsHost
    Implements IDisposable

    Public ReadOnly Property Dir As String
    Public ReadOnly Property Home As String

    Public Sub New()
        Dir = Path.Combine(Path.GetTempPath(), "ows_" & Guid.NewGuid().ToString("N"))
        Home = Path.Combine(Dir, "home")
        Directory.CreateDirectory(Home)
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        For Each f In Directory.GetFiles(bin)
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
    End Sub

    ''' <summary>Writes auxiliary.config beside the copy; keys not given keep the shipped value.</summary>
    Public Sub Config(ByVal values As Dictionary(Of String, String))
        Dim file = Path.Combine(Dir, "auxiliary.config")
        Dim doc = XDocument.Load(file)
        Dim lab = doc.Root.Element("Laboratorio")
        For Each kv In values
            lab.SetElementValue(kv.Key, kv.Value)
        Next
        doc.Save(file)
    End Sub

    ''' <summary>Runs OwsSolrara.exe with the arguments and returns what it printed.</summary>
    Public Function Run(ParamArray args As String()) As String
        Return RunMono(Path.Combine(Dir, "OwsSolrara.exe"), Dir, Home, args)
    End Function

    Public Shared Function RunMono(ByVal exe As String, ByVal workDir As String, ByVal home As String, ByVal args As String()) As String
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.WorkingDirectory = workDir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException(exe & " " & String.Join(" ", args))
            End If
            Return out & err.Result
        End Using
    End Function

    ''' <summary>Writes the host program's settings (stubs/HostSettings, NAME=VALUE) into this run's registry.</summary>
    Public Sub HostSettings(ParamArray settings As String())
        Dim psi As New ProcessStartInfo("bash", """" & Path.Combine(Dir, "host_settings.sh") & """ " &
                                        String.Join(" ", settings.Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("HOME") = Home
        Using p = Process.Start(psi)
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>The Log folder the program writes beside itself.</summary>
    Public Function LogDir() As String
        Return Path.Combine(Dir, "Log")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' A stand-in of stubs/ started as a process on a free port of 127.0.0.1.
''' </summary>
Public Class StubServer
    Implements IDisposable

    Private ReadOnly proc As Process
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property StateFile As String

    ''' <param name="exeName">LabWsStub.exe or FiskalyStub.exe, beside the test assembly.</param>
    Public Sub New(ByVal exeName As String, ParamArray extraArgs As String())
        Port = FreePort()
        StateFile = Path.Combine(Path.GetTempPath(), "stub_" & Guid.NewGuid().ToString("N") & ".json")
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exeName)
        Dim args = {Port.ToString(), StateFile}.Concat(extraArgs).Select(Function(a) """" & a & """")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        proc = Process.Start(psi)
        ' The stand-in prints one line once it listens.
        proc.StandardOutput.ReadLine()
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not proc.HasExited Then proc.Kill()
            proc.WaitForExit(5000)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' A database file made from the schema that ships with Data (Psdb.sql), read and written
''' directly with Mono.Data.Sqlite.
''' </summary>
Public Module TestDb
    Public Function Create(ByVal dbPath As String) As String
        Dim schema = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Psdb.sql"))
        Exec(dbPath, schema)
        Return dbPath
    End Function

    Public Sub Exec(ByVal dbPath As String, ByVal sql As String, ParamArray values As Object())
        Run(dbPath, sql, values, Function(cmd) cmd.ExecuteNonQuery())
    End Sub

    Public Function Query(ByVal dbPath As String, ByVal sql As String, ParamArray values As Object()) As DataTable
        Return Run(dbPath, sql, values, Function(cmd)
                                            Dim dt As New DataTable()
                                            Using r = cmd.ExecuteReader()
                                                dt.Load(r)
                                            End Using
                                            Return dt
                                        End Function)
    End Function

    ''' <summary>Opens the file, binds the values to the ? parameters in order and hands the command on.</summary>
    Private Function Run(Of T)(ByVal dbPath As String, ByVal sql As String, ByVal values As Object(), ByVal work As Func(Of SqliteCommand, T)) As T
        Using cn As New SqliteConnection("Data Source=" & dbPath)
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn)
                For Each v In values
                    cmd.Parameters.Add(New SqliteParameter() With {.Value = v})
                Next
                Return work(cmd)
            End Using
        End Using
    End Function
End Module
