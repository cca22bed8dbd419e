' Lists the questions that are not deleted, each joined with its type name, in the Result grid,
' and lets staff switch each one on or off or soft-delete it. Page_Load checks the staff session,
' opens the shared MySQL connection and handles a delete passed on the query string before it
' binds the grid, and Page_Unload closes that connection. RowDataBound writes a running row number
' into each row's link buttons, and RowCommand turns that number back into a data key to run the
' update. A question can be switched on only while fewer than five are active.
Imports System.Web
Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class Questions_Question_Setup
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Database helper that every query and update on this page goes through.
    ''' </summary>
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Starts as an unopened connection, so Page_Unload can call Close even when Page_Load never
    ''' replaced it with the established one.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    ''' <summary>
    ''' Counts the data rows bound during this request, starting at 0, and feeds the CommandArgument
    ''' values that Result_RowCommand uses as DataKeys indexes.
    ''' </summary>
    Dim Index As Integer = 0

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated <= 0 Then
            ' A StaffID session value of zero or less sends the user to the logout page before any
            ' database work.
            If Session("StaffID") <= 0 Then Response.Redirect("../Logout.aspx")
            objCnn = objDB.EstablishConnection()
            ' The return value is ignored here, and the call only resets the msg element.
            CountQuestionDefineData()
            ' A delete can arrive as a GET with QDDID and action=deleted; CLng keeps the value
            ' numeric before it is joined into the SQL.
            If Not Request.QueryString("QDDID") Is Nothing And IsNumeric(Request.QueryString("QDDID")) Then
                If Request.QueryString("action") = "deleted" Then
                    ' Soft delete: the row stays in the table but drops out of the Deleted=0
                    ' listing and the active count.
                    objDB.sqlExecute("UPDATE QuestionDefineData SET Deleted=1 WHERE QDDID=" & CLng(Request.QueryString("QDDID")).ToString(), objCnn)
                    CountQuestionDefineData()
                End If
                ViewReport()
            End If
            ' Postbacks do not rebind here; the handlers that change data call ViewReport
            ' themselves.
            If Not IsPostBack Then ViewReport()
        End If

    End Sub
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    Sub ViewReport()

        Dim dtQuestionDefineData As New DataTable

        ' The inner join drops questions whose type ID has no Uddtype row, and sorting by
        ' QDDOrdering sets the display order.
        dtQuestionDefineData = objDB.List("SELECT * FROM QuestionDefineData qd , Uddtype ut WHERE qd.QddTypeID=ut.UddtypeID And Deleted =0 ORDER BY QDDOrdering", objCnn)
        dtQuestionDefineData.TableName = "QuestionDefineData"

        If dtQuestionDefineData.Rows.Count > 0 Then
            Me.Result.DataSource = dtQuestionDefineData
            Me.Result.DataBind()
        Else
            ShowNoResultFound(dtQuestionDefineData, Me.Result)
        End If

    End Sub

    Private Sub ShowNoResultFound(ByVal source As DataTable, ByVal gv As GridView)
        ' Adds an empty row so the grid renders one data row to reuse as the message row; its null
        ' QDDID makes Result_RowDataBound skip it.
        source.Rows.Add(source.NewRow())
        gv.DataSource = source
        gv.DataBind()
        ' Uses the grid's declared Columns, so the message cell spans every declared column.
        Dim TotalColumns As Integer = gv.Columns.Count
        gv.Rows(0).Cells.Clear()
        gv.Rows(0).Cells.Add(New TableCell())
        gv.Rows(0).Cells(0).ColumnSpan = TotalColumns
        gv.Rows(0).Cells(0).HorizontalAlign = HorizontalAlign.Center
        gv.Rows(0).Cells(0).ForeColor = Drawing.Color.Red
        gv.Rows(0).Cells(0).Text = "NO RESULT FOUND!"
    End Sub

    '  << Count QuestionDefineData >>
    '  ****************************************************
    Function CountQuestionDefineData() As Boolean
        Dim dtAmount As New DataTable
        Dim AmountActivated As Integer = 0
        msg.InnerHtml = ""
        dtAmount = objDB.List("SELECT COUNT(QDDID)As Amount FROM QuestionDefineData WHERE Deleted=0 AND Activated=1", objCnn)
        ' The null check covers a null Amount; otherwise the count is read as an integer.
        If IsDBNull(dtAmount.Rows(0).Item("Amount")) Then
            AmountActivated = 0
        Else
            AmountActivated = dtAmount.Rows(0).Item("Amount")
        End If
        ' Returns True only below five, e.g. 4 active gives True and 5 gives False, which is the
        ' cap Result_RowCommand enforces.
        If AmountActivated < 5 Then Return True Else Return False
    End Function

    '  << Paging >>
    '  ****************************************************
    Protected Sub Result_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles Result.PageIndexChanging
        ' Rebinding is needed because postbacks skip ViewReport in Page_Load.
        Result.PageIndex = e.NewPageIndex
        ViewReport()
    End Sub

    Protected Sub Result_RowCommand(ByVal sender As Object, ByVal e As GridViewCommandEventArgs) Handles Result.RowCommand
        If e.CommandName = "cmActive" Then
            Try
                ' CommandArgument holds the position that Result_RowDataBound assigned, and
                ' DataKeys maps it back to the row's key on the current page.
                Dim ID As Integer = Result.DataKeys(Integer.Parse(e.CommandArgument.ToString())).Value
                Dim dtQuestion As New DataTable
                dtQuestion = objDB.List("SELECT * FROM QuestionDefineData WHERE QDDID=" & ID, objCnn)
                Dim Activated As Integer = dtQuestion.Rows(0).Item("Activated")

                ' Switching a question off is never limited, so it skips the count check.
                If Activated = 1 Then
                    Dim sql As String = "UPDATE QuestionDefineData "
                    If Activated = 0 Then
                        sql &= " SET Activated=1"
                    ElseIf Activated = 1 Then
                        sql &= " SET Activated=0"
                    End If
                    sql &= " WHERE QDDID=" & ID
                    objDB.sqlExecute(sql, objCnn)
                    ViewReport()
                    ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('บันทึกข้อมูลเรียบร้อยแล้ว')</script>", False)
                Else
                    ' With 4 active questions this passes and the fifth is switched on; with 5
                    ' active it fails and the limit alert is shown instead.
                    If CountQuestionDefineData() = True Then
                        Dim sql As String = "UPDATE QuestionDefineData "
                        If Activated = 0 Then
                            sql &= " SET Activated=1"
                        ElseIf Activated = 1 Then
                            sql &= " SET Activated=0"
                        End If
                        sql &= " WHERE QDDID=" & ID
                        objDB.sqlExecute(sql, objCnn)
                        ViewReport()
                        ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('บันทึกข้อมูลเรียบร้อยแล้ว')</script>", False)
                    Else
                        ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('การอนุญาตใช้งานคำถามหน้าร้าน อนุญาตใช้งานได้ไม่เกิน 5 คำถาม')</script>", False)
                    End If
                End If

            Catch ex As Exception
                ' Any failure, such as a bad index, a missing row or a database error, ends in a
                ' generic error alert and not a server error page.
                ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('เกิดข้อผิดพลาดในการบันทึกข้อมูล')</script>", False)
            End Try
        ElseIf e.CommandName = "cmDelete" Then
            Try
                Dim ID As Integer = Result.DataKeys(Integer.Parse(e.CommandArgument.ToString())).Value
                ' Soft delete, the same as the query-string path in Page_Load.
                Dim sql As String = "UPDATE QuestionDefineData SET Deleted=1"
                sql &= " WHERE QDDID=" & ID
                objDB.sqlExecute(sql, objCnn)
                ViewReport()
                ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('บันทึกข้อมูลเรียบร้อยแล้ว')</script>", False)
            Catch ex As Exception
                ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('เกิดข้อผิดพลาดในการบันทึกข้อมูล')</script>", False)
            End Try
        End If
    End Sub
    '  << Change color row when click >>
    '  ****************************************************
    Protected Sub Result_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles Result.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The placeholder row from ShowNoResultFound has a null QDDID, so it gets no links or
            ' prompts.
            If Not IsDBNull(DataBinder.Eval(e.Row.DataItem, "QDDID")) Then
                Dim UDDShopLink, UDDStatus, UDDTypeName As Label
                Dim lnkActive, lnkDelete As LinkButton
                lnkDelete = CType(e.Row.Cells(0).FindControl("lnkDelete"), LinkButton)
                ' The confirm result is returned from the click handler, so choosing Cancel stops
                ' the postback; the name is escaped to stay inside the quoted script string.
                lnkDelete.Attributes.Add("OnClick", "javascript:return confirm('คุณต้องการลบคำถาม  : " & JsStringEncode(DataBinder.Eval(e.Row.DataItem, "QDDName")) & " ใช้หรือไม่')")
                lnkActive = CType(e.Row.Cells(0).FindControl("lnkActive"), LinkButton)
                lnkActive.Attributes.Add("OnClick", "javascript:return confirm('คุณต้องการอนุญาตใช้งานคำถาม : " & JsStringEncode(DataBinder.Eval(e.Row.DataItem, "QDDName")) & " ใช้หรือไม่')")

                ' Each row click passes its zero-based RowIndex to the client-side SelectRow
                ' function.
                e.Row.Attributes("OnClick") = String.Format("javascript:SelectRow(this, {0});", e.Row.RowIndex)

                ' Uses the page-level counter, not e.Row.RowIndex, as the argument that
                ' Result_RowCommand resolves.
                lnkDelete.CommandArgument = Index.ToString()
                lnkActive.CommandArgument = Index.ToString()
                Index += 1

                Dim UDDType As Integer = DataBinder.Eval(e.Row.DataItem, "QDDTypeID")
                Dim Activated As Integer = DataBinder.Eval(e.Row.DataItem, "Activated")
                UDDStatus = CType(e.Row.Cells(0).FindControl("UDDStatus"), Label)
                UDDTypeName = CType(e.Row.Cells(0).FindControl("UDDTypeName"), Label)
                UDDShopLink = CType(e.Row.Cells(0).FindControl("UDDShopLink"), Label)

                ' Types 1, 2 and 5 show plain HTML-encoded text; types 3 and 4 show a link that
                ' opens the options popup for this QDDID; any other type ID leaves the label as it
                ' is.
                If UDDType = 1 Or UDDType = 2 Or UDDType = 5 Then
                    UDDTypeName.Text = HttpUtility.HtmlEncode(Convert.ToString(DataBinder.Eval(e.Row.DataItem, "UDDTypeName")))
                ElseIf UDDType = 3 Or UDDType = 4 Then
                    UDDTypeName.Text = "<a href=""#"" OnClick=""JavaScript: newWindow = window.open( '../Questions/Question_Option.aspx?QDDID=" & DataBinder.Eval(e.Row.DataItem, "QDDID") & "', '', 'width=800,height=400,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=0' ); newWindow.focus()"">" & HttpUtility.HtmlEncode(Convert.ToString(DataBinder.Eval(e.Row.DataItem, "UDDTypeName"))) & "</a>"
                End If

                ' Every question gets a popup link to its branch assignment page, keyed by QDDID.
                UDDShopLink.Text = "<a href=""#"" OnClick=""JavaScript: newWindow = window.open( '../Questions/Question_Shoplink.aspx?QDDID=" & DataBinder.Eval(e.Row.DataItem, "QDDID") & "', '', 'width=800,height=400,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=0' ); newWindow.focus()"">กำหนดสาขา</a>"

                ' Only the values 0 and 1 map to an image, so any other Activated value leaves the
                ' status label unchanged.
                If Activated = 0 Then
                    UDDStatus.Text = "<img alt=""ไม่อนุญาติใช้งาน"" src=""../Images/crossbl.gif"" />"
                ElseIf Activated = 1 Then
                    UDDStatus.Text = "<img alt=""อนุญาติใช้งาน"" src=""../Images/checkbl.gif"" />"
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes a value safe to place inside a single-quoted JavaScript string within an HTML
    ''' attribute.
    ''' </summary>
    Private Shared Function JsStringEncode(ByVal value As Object) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In Convert.ToString(value)
            Dim code As Integer = AscW(c)
            If code < 32 OrElse c = "\"c OrElse c = "'"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c OrElse code = &H2028 OrElse code = &H2029 Then
                sb.Append("\u").Append(code.ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

End Class
