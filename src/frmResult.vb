''' <summary>
''' Shows, read-only, the result files that StartProc wrote in the program folder.
''' </summary>
Public Class frmResult
    Private Sub frmResult_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strText As String = ""
        For Each FileName As String In New String() {"SendResultSimple.txt", "SendResultCust.txt", "SendResult.txt"}
            If System.IO.File.Exists(Application.StartupPath & "\" & FileName) Then
                strText = strText & System.IO.File.ReadAllText(Application.StartupPath & "\" & FileName, System.Text.Encoding.GetEncoding("shift_jis")) & vbCrLf
            End If
        Next
        Me.txtResult.Text = strText
    End Sub
End Class
