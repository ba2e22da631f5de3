Partial Public Class list

    '''<summary>
    '''idTree control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents idTree As Global.System.Web.UI.WebControls.PlaceHolder
End Class
