''' <summary>
''' Entry point that keeps up to two command-line arguments, allows one instance through a named
''' mutex, shows Form1 and runs the message loop until the form exits the application.
''' </summary>
Module modCommon


    Public gArgs(1) As String
    Public gfrm As Form1

    <STAThread()> _
    Public Sub Main(ByVal CmdArgs() As String)
        On Error GoTo Err

        Dim loargs1 As String
        Dim p As Integer

        For p = 0 To UBound(gArgs)
            gArgs(p) = ""
        Next p

        'コマンドライン引数用
        p = 0
        For Each loargs1 In CmdArgs
            gArgs(p) = loargs1
            p = p + 1
            ' gArgs has two slots, so further arguments are ignored.
            If p >= UBound(gArgs) + 1 Then Exit For
        Next

        Dim mt As New System.Threading.Mutex(False, "RoaAutoWink")
        ' With a first argument, wait up to 30 seconds for a previous holder to release the mutex;
        ' without one, fail at once.
        If gArgs(0) <> "" Then
            '第一引数があれば
            If mt.WaitOne(30000, True) = False Then
                MessageBox.Show("多重起動はできません。")
                Exit Sub
            End If
        Else
            '第一引数がなければ
            If mt.WaitOne(0, False) = False Then
                '既に起動していると判断する
                MessageBox.Show("多重起動はできません。")
                Exit Sub
            End If
        End If

        If gArgs(0) <> "" Then
        End If

        gfrm = New Form1
        gfrm.Show()

        ' Returns only on Application.Exit, then releases the mutex.
        Application.Run()
        mt.ReleaseMutex()

        Exit Sub
Err:
        MessageBox.Show(Err.Description)

    End Sub

    Public Function GetAppPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Sub gFileDelete(ByVal loTergetStr As String)
        On Error GoTo Err
        ' Any error from Kill is swallowed.
        Kill(loTergetStr)
        Exit Sub
Err:
    End Sub

End Module
