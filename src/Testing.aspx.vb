' Lists parts for one shop and shows a chosen part's details. On the first request, BindData reads
' the SHOP query value and loads up to 30 matching MTP_master rows into a DataSet. It keeps that
' DataSet in ViewState and binds the dgTesting grid to it. A grid row command looks up that row's
' NIIN and copies its columns into the text boxes. A page change sets the grid's page index and
' then rebinds.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient

Partial Public Class _Testing
    Inherits System.Web.UI.Page
    Public sqlconn As New SqlConnection
    Public sqlcomm As New SqlCommand
    Public r As SqlDataReader
    Public sql As String
    Public TheTB As New System.Web.UI.DataBinder

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        sqlconn.ConnectionString = ConfigurationManager.ConnectionStrings("MAN_DREP").ConnectionString
        ' Binding runs only on the first request, so a row command works against the grid state
        ' restored from view state; the paging handler rebinds itself.
        If Not (Page.IsPostBack) Then
            BindData()
        End If
    End Sub

    Sub BindData()
        Dim strConnString As String = ConfigurationManager.ConnectionStrings("MAN_DREP").ConnectionString
        Dim conn As New SqlConnection(strConnString)
        ' A request without SHOP lists no parts. The trailing space added by Default.aspx is
        ' kept; SQL Server's = ignores trailing spaces.
        Dim varSelect As String = If(Request.QueryString("SHOP"), "")
        conn.Open()

        ' The parameter carries the shop value, so it is never spliced into the SQL text; at most
        ' 30 rows come back for the grid to page through.
        Dim strSQLSelect As String = "SELECT top 30 [NIIN],FSC,Noun, Shop FROM [MTP_master] where Shop = @Shop"
        Dim dtAdapter As New SqlDataAdapter
        dtAdapter.SelectCommand = New SqlCommand(strSQLSelect, conn)
        dtAdapter.SelectCommand.Parameters.AddWithValue("@Shop", varSelect)
        Dim objDataset As New DataSet()
        dtAdapter.Fill(objDataset, "Testing")
        ' The grid binds from this ViewState copy, which each call to BindData replaces.
        ViewState.Add("TestingDataSet", objDataset)

        dgTesting.DataSource = ViewState("TestingDataSet")
        dgTesting.DataBind()
        conn.Close()
    End Sub

    Public Sub dgTesting_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Dim masterconn As SqlConnection = New SqlConnection
        masterconn.ConnectionString = ConfigurationManager.ConnectionStrings("MAN_DREP").ConnectionString

        Dim mastercomm As SqlCommand = New SqlCommand
        Dim masterr As SqlDataReader

        Dim masterSql As String

        Dim TestNIIN As String

        Try
            ' The second cell's text is taken as the NIIN, so changing the grid's column order
            ' changes which value is looked up.
            TestNIIN = e.Item.Cells(1).Text


            masterconn.Open()

            masterSql = "select *  from dbo.MTP_master where NIIN = @NIIN"
            mastercomm.CommandText = masterSql
            mastercomm.Parameters.AddWithValue("@NIIN", TestNIIN)
            mastercomm.Connection = masterconn
            masterr = mastercomm.ExecuteReader

            ' If several rows share the NIIN, each row overwrites the boxes and the last row's
            ' values remain. If no row matches, the boxes keep their earlier text.
            While masterr.Read
                If IsDBNull(masterr("NIIN")) Then
                    txtNIIN.Text = ""
                Else
                    txtNIIN.Text = masterr("NIIN")
                End If
                If IsDBNull(masterr("FSC")) Then
                    txtFSC.Text = ""
                Else
                    txtFSC.Text = masterr("FSC")
                End If
                If IsDBNull(masterr("Noun")) Then
                    txtNoun.Text = ""
                Else
                    txtNoun.Text = masterr("Noun")
                End If
                If IsDBNull(masterr("Shop")) Then
                    txtShop.Text = ""
                Else
                    txtShop.Text = masterr("Shop")
                End If


            End While
        Catch ex As Exception

        Finally
            ' Finally closes the connection whether the query succeeded or threw.
            masterconn.Close()
        End Try
    End Sub

    Public Sub dgTesting_paging(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)

        ' The index must be set before BindData calls DataBind so the new page is shown; BindData
        ' queries the database again.
        dgTesting.CurrentPageIndex = e.NewPageIndex
        BindData()

    End Sub
End Class
