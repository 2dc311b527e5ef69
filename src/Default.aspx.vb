' Sends each postback to Testing.aspx, passing the dropdown's selected value plus a trailing space
' as SHOP.
Imports System.Data.OleDb

Partial Public Class _Default
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (Page.IsPostBack) Then
            Response.Redirect("Testing.aspx?SHOP=" & DropDownList1.SelectedValue & " ")
        End If
    End Sub

End Class
