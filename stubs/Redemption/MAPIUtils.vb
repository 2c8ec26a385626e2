' Stand-in for the Redemption library: MAPI helpers over the items of the in-memory mailbox.

Public Class MAPIUtils
    ''' <summary>Sets the property on the item behind MAPIProp (its MAPIOBJECT) and saves it when asked.</summary>
    Public Sub HrSetOneProp(MAPIProp As Object, PropTag As Integer, Value As Object, Optional bSave As Boolean = False)
        Dim item As RDOMail = CType(MAPIProp, RDOMail)
        item.Fields(PropTag) = Value
        If bSave Then item.Save()
    End Sub

    Public Sub Cleanup()
    End Sub
End Class

Public Class MAPIUtilsClass
    Inherits MAPIUtils
End Class
