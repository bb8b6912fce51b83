Imports System.Windows.Forms

Partial Friend Class Addin

    ' Ctrl+Click on the page shows the tag, name and id of the element last under the mouse,
    ' so the field names for the Settings table can be read off a page.
    Private Sub Document_DebugClick(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        If e.CtrlKeyPressed AndAlso Not IsNothing(Me.srcElement) Then
            MsgBox("Tag: " & Me.srcElement.TagName & vbNewLine & "Name: " & Me.srcElement.Name & vbNewLine & "ID: " & Me.srcElement.Id, MsgBoxStyle.OkOnly, "Air Canada Debug")
        End If
    End Sub

End Class
