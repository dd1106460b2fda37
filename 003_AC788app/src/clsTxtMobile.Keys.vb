' The other half of the Partial clsTxtMobile: the keys it sends to leave the field (Tab to the next
' field, Shift+Tab back to the previous one), typed through modCe.ce_SendKey.
Partial Public Class clsTxtMobile
    Private Const KEY_TAB As Keys = Keys.Tab
    Private Const KEY_SHIFTBACKTAB As Keys = Keys.Tab Or Keys.Shift

    Private Sub SendKey(ByVal key As Keys)
        ce_SendKey(key And Keys.KeyCode, (key And Keys.Shift) = Keys.Shift)
    End Sub
End Class
