''' <summary>
''' Lets the user pick a company or a position from a paged list searched on the server. Load_Page
''' builds an XML request from DropdownType, Opener's PCRID, the page number and TextBox1's text,
''' and posts it through Opener.Send2ASP. It then passes the reply to Load_Companies or
''' Load_positions, which refill DG1 and give each row an XML Tag. The reply's BOF and EOF flags
''' switch Button3 and Button4 on or off. Opener and DropdownType must be set before the form loads,
''' because Load runs Load_Page at once.
''' </summary>
Public Class Dropdown
    ''' <summary>
    ''' Only "COMPANY" and "POSITION" send a request; any other value sends nothing and adds no
    ''' rows.
    ''' </summary>
    Public DropdownType As String
    Public DropdownCaption As String
    Public Opener As AddrControl1 'set to the addrcontrol
    ''' <summary>
    ''' One-based page number. A search resets it to 1 and Button3 or Button4 steps it, but
    ''' Load_Page never stores the page it loads.
    ''' </summary>
    Public currentpage As Integer = 1
    Public pagecount As Integer
    ''' <summary>
    ''' Receives the chosen row's Tag, an XML fragment holding coid and company_name or joid and
    ''' job_title. It stays unset on Cancel or when no row is selected.
    ''' </summary>
    Public selecteditem As String
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If DG1.SelectedRows.Count > 0 Then
            ' The Tag is returned instead of the visible cells so the caller gets the record id as
            ' well as the name; with MultiSelect off only the first selected row can exist.
            selecteditem = DG1.SelectedRows(0).Tag
        End If
        Me.Close()
    End Sub

    Private Sub Dropdown_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = DropdownCaption
        ' The first request is always page 1, filtered by whatever TextBox1 holds at that moment.
        Load_Page(1)
        TextBox1.Focus()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Cancel closes without assigning selecteditem.
        Me.Close()
    End Sub
    ''' <summary>
    ''' For COMPANY, page 2 and search "ab", dta becomes
    ''' "&lt;ACTION&gt;COMPANYLIST&lt;/ACTION&gt;&lt;PCRID&gt;…&lt;/PCRID&gt;&lt;PAGE&gt;2&lt;/PAGE&gt;&lt;SEARCH&gt;ab&lt;/SEARCH&gt;&lt;PAYLOAD&gt;&lt;/PAYLOAD&gt;".
    ''' It is posted to BaseURL &amp; "/inhale2.exe" with 60 as the last argument.
    ''' </summary>
    Public Sub Load_Page(pagenumber As Integer)
        Dim dta As String = "", rval As String = ""
        Cursor.Current = Cursors.WaitCursor
        Select Case DropdownType
            Case "COMPANY"
                dta = "<ACTION>COMPANYLIST</ACTION><PCRID>" & Opener.PCRID & "</PCRID><PAGE>" & pagenumber & "</PAGE><SEARCH>" & TextBox1.Text & "</SEARCH><PAYLOAD></PAYLOAD>"
                rval = Opener.Send2ASP(Opener.BaseURL & "/inhale2.exe", dta, 60)
                Load_Companies(rval)
            Case "POSITION"
                dta = "<ACTION>POSITIONLIST</ACTION><PCRID>" & Opener.PCRID & "</PCRID><PAGE>" & pagenumber & "</PAGE><SEARCH>" & TextBox1.Text & "</SEARCH><PAYLOAD></PAYLOAD>"
                rval = Opener.Send2ASP(Opener.BaseURL & "/inhale2.exe", dta, 60)
                Load_positions(rval)
        End Select
        ' A BOF value of "Y" marks the first page and disables Previous; any other result,
        ' including a missing tag, enables it.
        If ParseXML("BOF", rval, "", "") = "Y" Then
            Button3.Enabled = False
        Else
            Button3.Enabled = True
        End If
        If ParseXML("EOF", rval, "", "") = "Y" Then
            Button4.Enabled = False
        Else
            Button4.Enabled = True
        End If
        ' An empty result overrides both flags, so neither paging button stays usable.
        If DG1.RowCount = 0 Then
            Button3.Enabled = False
            Button4.Enabled = False
        End If

        Cursor.Current = Cursors.Default

    End Sub
    ''' <summary>
    ''' The grid's columns and style are rebuilt on every call because Load_positions reuses the
    ''' same DG1 with a different set of columns.
    ''' </summary>
    Public Sub Load_Companies(ByVal rval As String)
        DG1.Rows.Clear()
        DG1.ColumnCount = 5
        DG1.AllowUserToAddRows = False
        DG1.AllowUserToDeleteRows = False
        DG1.ReadOnly = True
        With DG1.ColumnHeadersDefaultCellStyle
            .BackColor = Color.Navy
            .ForeColor = Color.White
            .Font = New Font(DG1.Font, FontStyle.Bold)
        End With
        With DG1
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            .CellBorderStyle = DataGridViewCellBorderStyle.Single
            .GridColor = Color.Gray
            .RowHeadersVisible = False

            .Columns(0).Name = "Company Name"
            .Columns(0).Width = 210
            .Columns(1).Name = "City"
            .Columns(2).Name = "State"
            .Columns(3).Name = "Zip"
            .Columns(4).Name = "Phone"
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
        End With

        Dim records() As String
        Dim recct As Integer
        Dim row(6) As String
        Dim rowct As Integer
        ' Splitting on "</record>" leaves a trailing piece after the last record. For example, two
        ' records give three pieces, but the third has no company_name and the Len check skips it.
        records = Split(rval, "</record>")
        For recct = 0 To UBound(records)
            row(0) = ParseXML("company_name", records(recct), "", "")
            If Len(row(0)) > 0 Then
                row(1) = ParseXML("city", records(recct), "", "")
                row(2) = ParseXML("state", records(recct), "", "")
                row(3) = ParseXML("zip", records(recct), "", "")
                row(4) = ParseXML("phone", records(recct), "", "")

                DG1.Rows.Add(row)
                ' rowct counts only rows actually added, so it matches the new row's index. This
                ' holds because Rows.Clear emptied the grid and user-added rows are off. The Tag
                ' carries coid and company_name for selecteditem.
                DG1.Rows(rowct).Tag = "<coid>" & ParseXML("coid", records(recct), "", "") & "</coid><company_name>" & ParseXML("company_name", records(recct), "", "") & "</company_name>"
                rowct = rowct + 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same pattern as Load_Companies, but with six columns and job_title as the field whose
    ''' presence decides whether a record becomes a row.
    ''' </summary>
    Public Sub Load_positions(ByVal rval As String)
        DG1.Rows.Clear()
        DG1.ColumnCount = 6
        DG1.AllowUserToAddRows = False
        DG1.AllowUserToDeleteRows = False
        DG1.ReadOnly = True
        With DG1.ColumnHeadersDefaultCellStyle
            .BackColor = Color.Navy
            .ForeColor = Color.White
            .Font = New Font(DG1.Font, FontStyle.Bold)
        End With
        With DG1
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            .CellBorderStyle = DataGridViewCellBorderStyle.Single
            .GridColor = Color.Gray
            .RowHeadersVisible = False

            .Columns(0).Name = "Job Title"
            .Columns(0).Width = 190
            .Columns(1).Name = "Position Id"
            .Columns(2).Name = "Company Name"
            .Columns(2).Width = 210
            .Columns(3).Name = "City"
            .Columns(4).Name = "State"
            .Columns(5).Name = "Date"
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
        End With

        Dim records() As String
        Dim recct As Integer
        Dim row(5) As String
        Dim rowct As Integer
        records = Split(rval, "</record>")
        For recct = 0 To UBound(records)
            row(0) = ParseXML("job_title", records(recct), "", "")
            If Len(row(0)) > 0 Then
                row(1) = ParseXML("position_id", records(recct), "", "")
                row(2) = ParseXML("company_name", records(recct), "", "")
                row(3) = ParseXML("city", records(recct), "", "")
                row(4) = ParseXML("state", records(recct), "", "")
                row(5) = ParseXML("date_posted", records(recct), "", "")

                DG1.Rows.Add(row)
                ' The Tag carries joid and job_title, so a caller can tell a position pick from a
                ' company pick by its tags.
                DG1.Rows(rowct).Tag = "<joid>" & ParseXML("joid", records(recct), "", "") & "</joid><job_title>" & ParseXML("job_title", records(recct), "", "") & "</job_title>"
                rowct = rowct + 1
            End If
        Next

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        'prev page
        currentpage = currentpage - 1
        ' Previous is only enabled when the last reply did not report BOF, so this normally stays
        ' at page 1 or above.
        Load_Page(currentpage)
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        'next page
        currentpage = currentpage + 1
        ' Next is only enabled when the last reply did not report EOF.
        Load_Page(currentpage)
    End Sub

    Sub checknextprev()
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        'search
        currentpage = 1
        ' A new search restarts at page 1 so currentpage matches the filtered result set.
        Load_Page(1)
    End Sub
    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        ' Enter runs the search.
        If e.KeyCode = Keys.Enter Then
            ' The same sender and event args are passed to the search handler, which ignores them.
            Button5_Click(sender, e)
        End If
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub DG1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DG1.CellContentClick

    End Sub

    Private Sub DG1_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DG1.CellContentDoubleClick

    End Sub

    Private Sub DG1_DoubleClick(sender As Object, e As EventArgs) Handles DG1.DoubleClick
        ' Double-clicking anywhere in the grid acts like OK on the current selection, so it can
        ' close with selecteditem unset if no row is selected.
        Button1_Click(sender, e)
    End Sub
End Class
