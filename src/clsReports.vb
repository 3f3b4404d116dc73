Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' Declares no members, so it holds no state and offers nothing to call.
''' </summary>
Public Class clsReports

End Class
