' Each test starts UPDate.exe under Mono and reads the value back from Mono's registry, kept in a
' temporary folder that the child inherits through MONO_REGISTRY_PATH.
Public Class RegUPTests
    Const KeyPath = "SOFTWARE\Infineon\TPM Software\TCS\MSFTTBS\CmdRepeater"
    Private Output As String

    Shared Sub New()
        ' The folder is only named here, not created; because a shared constructor runs before any
        ' Run, the test process and every child share this one store.
        Dim store = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", store)
    End Sub

    ' Runs UPDate.exe with a clean key; while it runs, keys go to each "Update" message box.
    Private Function Run(args As String, Optional keys As String = "Return", Optional store As String = Nothing) As Integer
        ' Passing False means a missing key raises nothing, so each test starts with the value
        ' absent and Value returns Nothing unless the child wrote it.
        Registry.LocalMachine.DeleteSubKeyTree(KeyPath, False)
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UPDate.exe")
        ' The quotes keep an exe path with spaces as one argument; UseShellExecute must be False
        ' for output redirection and per-process environment variables.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        If store IsNot Nothing Then info.EnvironmentVariables("MONO_REGISTRY_PATH") = store
        Using p = Process.Start(info)
            ' Reading starts before the wait so a full output pipe cannot block the child.
            Dim reading = p.StandardOutput.ReadToEndAsync()
            ' The loop resends keys every 500 milliseconds until the child exits.
            Do Until p.WaitForExit(500)
                Dim xdotool As New ProcessStartInfo("xdotool", "search --name ^Update$ key --window %1 " & keys) With {.UseShellExecute = False, .RedirectStandardError = True}
                Process.Start(xdotool).WaitForExit()
            Loop
            Output = reading.Result
            Return p.ExitCode
        End Using
    End Function

    Private Function Value() As Object
        Return Registry.GetValue("HKEY_LOCAL_MACHINE\" & KeyPath, "TBSResumeDelay", Nothing)
    End Function

    <Fact>
    Public Sub SilentUpperCaseWritesValueAndListsArguments()
        Assert.Equal(0, Run("-S -E"))
        Assert.Equal(5000, Value())
        ' Splitting on both CR and LF with empty entries dropped lets CRLF output match whole
        ' lines.
        Dim lines = Output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Contains("-S", lines)
        Assert.Contains("-E", lines)
    End Sub

    <Fact>
    Public Sub SilentFailsWhereStoreCannotBeWritten()
        Dim file = IO.Path.GetTempFileName()
        ' The store path sits under an existing file, so no folder can be created there.
        Assert.Equal(1, Run("-s", store:=IO.Path.Combine(file, "store")))
    End Sub

    <Fact>
    Public Sub OkWritesValue()
        Assert.Equal(0, Run("", "Tab Return"))
        Assert.Equal(5000, Value())
    End Sub

    <Fact>
    Public Sub ReturnCancelsAndWritesNothing()
        Assert.Equal(1, Run("-e"))
        Assert.Null(Value())
    End Sub
End Class
