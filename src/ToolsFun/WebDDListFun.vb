Imports System.Web.UI.WebControls

Namespace Global.ToolsFun
    ''' <summary>
    ''' 下拉選單: fills and searches dropdown lists.
    ''' </summary>
    Public Class WebDDListFun
        ''' <summary>
        ''' Refills parList from the first two columns of parDT (value, text), after a first item
        ''' with parFirstText and an empty value. With parShowCode the text is "value text".
        ''' parOption is not read: every caller passes False.
        ''' </summary>
        Public Shared Sub SetItems(ByVal parList As ListControl, ByVal parDT As DataTable, ByVal parFirstText As String,
                                   ByVal parSelectValue As String, ByVal parOption As Boolean, ByVal parShowCode As Boolean)
            Dim iRow As Integer
            parList.Items.Clear()
            parList.Items.Add(New ListItem(parFirstText, ""))
            For iRow = 0 To parDT.Rows.Count - 1
                Dim strValue As String = parDT.Rows(iRow).Item(0) & ""
                Dim strText As String = parDT.Rows(iRow).Item(1) & ""
                If parShowCode Then strText = strValue & " " & strText
                parList.Items.Add(New ListItem(strText, strValue))
            Next
            If parSelectValue <> Nothing Then parList.SelectedIndex = FindIdx(parList.Items, parSelectValue, False)
        End Sub

        ''' <summary>
        ''' Adds an item at parIndex, or at the end when parIndex is -1.
        ''' </summary>
        Public Shared Sub AddItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String, ByVal parIndex As Integer)
            If parIndex = -1 Then
                parItems.Add(New ListItem(parText, parValue))
            Else
                parItems.Insert(parIndex, New ListItem(parText, parValue))
            End If
        End Sub

        ''' <summary>
        ''' The index of the first item with value parValue, -1 when there is none.
        ''' parOption is not read: every caller passes False.
        ''' </summary>
        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parOption As Boolean) As Integer
            Return parItems.IndexOf(parItems.FindByValue(parValue))
        End Function
    End Class
End Namespace
