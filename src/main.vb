' Before launching the child program, any XPanel.exe waiting in the Updates folder beside this
' program replaces the current one. The old copy is parked in Temp so it can be put back if the
' move fails. XPanel.exe is then started maximized from the startup folder, and errors from either
' step appear in a message box.
Imports System.IO
Module Main

    Sub main()
        ' Runs before the launch so the new executable is the one started; Update catches its own
        ' errors, so the launch still happens.
        Update()
        StartChildApplication()

    End Sub
    Private Sub StartChildApplication()
        Dim XPanel As Process
        Try
            XPanel = New Process
            With XPanel.StartInfo
                .FileName = "XPanel.exe"
                .WorkingDirectory = Application.StartupPath
                .WindowStyle = ProcessWindowStyle.Maximized
            End With
            XPanel.Start()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function UpdateAvailable() As Boolean
    End Function
    Private Function Update() As Boolean
        Try
            ' Any file in Updates triggers this branch, but only XPanel.exe is moved; if Updates
            ' is absent, GetFiles throws and the outer handler shows the message.
            If System.IO.Directory.GetFiles(Application.StartupPath & "\Updates\", "*.*").Length > 0 Then
                With Application.StartupPath
                    Dim UpdateFolder As String = .ToString & "\Updates\"
                    Dim DestinationFolder As String = .ToString & "\"
                    Dim RollBackFolder As String = .ToString & "\Temp\"
                    If System.IO.File.Exists(UpdateFolder & "XPanel.exe") Then
                        ' File.Move throws when its target exists, so the stale rollback copy is
                        ' removed first.
                        If System.IO.File.Exists(RollBackFolder & "XPanel.exe") Then
                            System.IO.File.Delete(RollBackFolder & "XPanel.exe")
                        End If
                        System.IO.Directory.CreateDirectory(RollBackFolder)
                        If System.IO.File.Exists(DestinationFolder & "XPanel.exe") Then System.IO.File.Move(DestinationFolder & "XPanel.exe", RollBackFolder & "XPanel.exe")
                        If System.IO.File.Exists(DestinationFolder & "XPanel.exe") Then
                            System.IO.File.Delete(DestinationFolder & "XPanel.exe")
                        End If
                        Try
                            System.IO.File.Move(UpdateFolder & "XPanel.exe", DestinationFolder & "XPanel.exe")
                        Catch
                            System.IO.File.Delete(DestinationFolder & "XPanel.exe")
                            System.IO.File.Move(RollBackFolder & "XPanel.exe", DestinationFolder & "XPanel.exe")
                            Throw
                        End Try

                    End If


                End With
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function
End Module
