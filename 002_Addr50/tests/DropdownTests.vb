Imports System.IO
Imports System.Net
Imports System.Net.Sockets
''' <summary>
''' Opens the Dropdown as the example does, against the server stand-in run on a free port with a
''' fresh copy of the sample data.
''' </summary>
Public Class DropdownTests
    Implements IDisposable

    Private ReadOnly server As Process
    Private ReadOnly baseUrl As String

    Public Sub New()
        ' Binding to port 0 makes the OS pick a free port; the listener is then stopped so the
        ' server can take that port.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' The server gets a temp copy of the sample data, so whatever it writes never reaches the
        ' file in the build folder.
        Dim data = Path.GetTempFileName()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-data.json"), data, True)
        server = Process.Start(New ProcessStartInfo("mono", $"Server.exe {port} ""{data}""") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, so no request is sent before it is
        ' listening.
        server.StandardOutput.ReadLine() ' "listening on ..."
        baseUrl = "http://127.0.0.1:" & port
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance for each test, so each test starts its own server and kills
        ' it here.
        server.Kill()
    End Sub

    ' Shows the dialog; act runs once it is loaded, inside its loop, and must close it.
    Private Function Show(type As String, act As Action(Of Dropdown)) As Dropdown
        Dim opener As New AddrControl1 With {.PCRID = "42", .BaseURL = baseUrl}
        Dim dialog As New Dropdown With {.Opener = opener, .DropdownType = type, .DropdownCaption = "Pick"}
        Dim failure As Exception = Nothing
        ' Shown fires once the modal loop is running, so act can click buttons. An exception is
        ' caught and the dialog is closed so that ShowDialog returns. The exception is then thrown
        ' again below, on the test's thread.
        AddHandler dialog.Shown, Sub()
                                     Try
                                         act(dialog)
                                     Catch ex As Exception
                                         failure = ex
                                         dialog.Close()
                                     End Try
                                 End Sub
        dialog.ShowDialog()
        If failure IsNot Nothing Then Throw failure
        Return dialog
    End Function

    Private Shared Sub Search(dialog As Dropdown, text As String)
        dialog.TextBox1.Text = text
        ' Button5 runs the search for TextBox1's text.
        dialog.Button5.PerformClick()
    End Sub

    ''' <summary>
    ''' Button3 goes to the previous page and Button4 to the next one; their Enabled state shows
    ''' where the paging stands.
    ''' </summary>
    Private Shared Sub AssertPage(dialog As Dropdown, rows As Integer, prev As Boolean, [next] As Boolean)
        Assert.Equal(rows, dialog.DG1.RowCount)
        Assert.Equal(prev, dialog.Button3.Enabled)
        Assert.Equal([next], dialog.Button4.Enabled)
    End Sub

    <Fact>
    Public Sub PagesSearchesAndPicksACompanyOrPosition()
        Dim companies = Show("COMPANY", Sub(d)
                                            Assert.Equal("Pick", d.Text)
                                            ' Pages hold five rows. The pages go 5, 5, 2, so there
                                            ' are twelve companies, and only the last page turns
                                            ' Next off.
                                            AssertPage(d, 5, False, True)
                                            Assert.Equal("Acme Tooling", d.DG1.Rows(0).Cells(0).Value)
                                            d.Button4.PerformClick()
                                            AssertPage(d, 5, True, True)
                                            d.Button4.PerformClick()
                                            AssertPage(d, 2, True, False)
                                            Assert.Equal("Lakeshore Logistics", d.DG1.Rows(1).Cells(0).Value)
                                            ' Going back from the last page gives the full middle
                                            ' page again, with both directions open.
                                            d.Button3.PerformClick()
                                            AssertPage(d, 5, True, True)
                                            ' The search ignores case: "HARBOR" matches "Harbor
                                            ' Foods". The result starts again on an unpaged single
                                            ' row.
                                            Search(d, "HARBOR")
                                            AssertPage(d, 1, False, False)
                                            ' Button1 takes the current row and closes the dialog.
                                            ' selecteditem then holds that row's id and name as
                                            ' XML tags.
                                            d.Button1.PerformClick()
                                        End Sub)
        Assert.Equal("<coid>107</coid><company_name>Harbor Foods</company_name>", companies.selecteditem)

        Dim positions = Show("POSITION", Sub(d)
                                             Search(d, "engineer")
                                             AssertPage(d, 2, False, False)
                                             ' The second column of a position row holds its code.
                                             Assert.Equal("P-001", d.DG1.Rows(0).Cells(1).Value)
                                             d.Button1.PerformClick()
                                         End Sub)
        Assert.Equal("<joid>500</joid><job_title>Software Engineer</job_title>", positions.selecteditem)
    End Sub

    <Fact>
    Public Sub ASearchWithNoMatchLeavesAnEmptyGridAndNoSelection()
        Dim dialog = Show("COMPANY", Sub(d)
                                         Search(d, "no such company")
                                         AssertPage(d, 0, False, False)
                                         d.Button1.PerformClick()
                                     End Sub)
        ' With an empty grid, Button1 has no row to take, so selecteditem stays Nothing.
        Assert.Null(dialog.selecteditem)
    End Sub
End Class
