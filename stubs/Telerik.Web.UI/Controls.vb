' Stand-in for the rest of Telerik.Web.UI that the page uses: RadButton, RadAjaxManager.Alert, the
' loading panel, and plain containers for the script manager, code block, ajax panel and tabs.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class RadButton
    Inherits Button
End Class

Public Class RadAjaxManager
    Inherits Control

    Public Sub Alert(message As String)
        Page.ClientScript.RegisterStartupScript(GetType(RadAjaxManager), "alert", "alert(" & HttpUtility.JavaScriptStringEncode(message, True) & ");", True)
    End Sub
End Class

Public Class RadAjaxLoadingPanel
    Inherits Panel

    Public Property Transparency As Integer
End Class

Public Class RadScriptManager
    Inherits PlaceHolder
End Class

Public Class RadCodeBlock
    Inherits PlaceHolder
End Class

Public Class RadAjaxPanel
    Inherits PlaceHolder
End Class

Public Class RadTabStrip
    Inherits PlaceHolder
End Class

Public Class RadMultiPage
    Inherits PlaceHolder
End Class

Public Class RadPageView
    Inherits PlaceHolder
End Class
