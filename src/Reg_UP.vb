' Writes one DWORD value under a HKEY_LOCAL_MACHINE subkey, with optional confirmation and result
' dialogs. The -s flag suppresses all dialogs and -e switches the text from Japanese to English.
' Control moves by GoTo through confirmation, the registry write, and then either ERROR1 (exit
' code 1) or NEXT2 (exit code 0), ending at FINISH.
Imports Microsoft.Win32

Module Reg_UP
    Sub Main()
        Dim item As String
        Dim args() As String
        Dim msg = ""
        Dim msgRes = 0
        Dim Silent = 0
        Dim English = 0

        Dim Index As Integer
        Try
            Console.WriteLine(System.Environment.CommandLine)
            args = System.Environment.GetCommandLineArgs()

            For Each item In args
                Console.WriteLine(item)
            Next

            ' Flags match case-insensitively at any position, including index 0, which holds the
            ' program path.
            For Index = 0 To args.Length - 1
                If (args(Index).ToLower() = "-s") Then
                    Silent = 1
                End If
                If (args(Index).ToLower() = "-e") Then
                    English = 1
                End If
            Next
        Catch e As Exception
            ' If reading arguments fails, the failure message is shown in English.
            English = 1
            GoTo ERROR1
        End Try

        Try
            If (Silent = 0) Then
                ' Choose is 1-based: English of 0 picks the Japanese text, and 1 (set by -e) picks
                ' the English text.
                msg = Choose(English + 1, _
                             "更新プログラムを" & vbCrLf & _
                             "実行してもよろしいですか？", _
                             "Is it OK to update?")
                msgRes = MsgBox(msg, MsgBoxStyle.Question Or MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2, "Update")

                If (msgRes = MsgBoxResult.Ok) Then
                    GoTo NEXT1
                End If
                ' Pressing Cancel or closing the dialog is treated as a failure.
                GoTo ERROR1
            End If
        Catch e As Exception
            GoTo ERROR1
        End Try

NEXT1:
        Try
            Dim rKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
            Dim subKey As String = "SOFTWARE\Infineon\TPM Software\TCS\MSFTTBS\CmdRepeater"
            Dim value As String = "TBSResumeDelay"
            Dim kind As RegistryValueKind = RegistryValueKind.DWord
            Dim data As String = CInt("&H00001388")
            ' CreateSubKey opens the key if it exists or creates it. Writing under LocalMachine
            ' can throw without sufficient rights, and that exception leads to ERROR1.
            Dim paramKey As RegistryKey = rKey.CreateSubKey(subKey)
            paramKey.SetValue(value, data, kind)

        Catch e As Exception
            GoTo ERROR1
        End Try
        GoTo NEXT2

ERROR1:
        If (Silent = 0) Then
            msg = Choose(English + 1, "更新に失敗しました。", "The update was incomplete.")
            Call MsgBox(msg, MsgBoxStyle.Information, "Update")

        End If

        System.Environment.ExitCode = 1
        ' Jumps past NEXT2 so the failure exit code is kept.
        GoTo FINISH


NEXT2:
        If (Silent = 0) Then
            msg = Choose(English + 1, "更新が完了しました。" & vbCrLf & "PCを再起動してください。", "The update was complete." & vbCrLf & "Please reboot the PC.")
            Call MsgBox(msg, MsgBoxStyle.Information, "Update")
        End If

        System.Environment.ExitCode = 0
FINISH:
        ' The process ends with the exit code set by whichever path ran.
        System.Environment.Exit(System.Environment.ExitCode)

    End Sub

End Module
