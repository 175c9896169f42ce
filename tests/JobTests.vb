Imports System.Windows.Forms
Imports Xunit

' Each test shows a program's own Form1 under Xvfb; its Form1_Load runs against the stand-in, seeded anew.
Public Class JobTests
    Sub New()
        ' xUnit builds a new instance for each test, so every test starts with both databases
        ' reseeded and no stored procedures. The listener is started only once.
        SqlServerStandIn.Start()
    End Sub

    <Fact>
    Sub Job1ListsTheRowsOfEachNonEmptyResultSet()
        Dim form As New WindowsApplication1.Form1()
        form.Show()
        ' Money values end in four decimals because money travels as a count of ten-thousandths,
        ' so 99.5 arrives as 995000.
        Assert.Equal({"------> RecordsAffected:-1", "Ada Brook -- Leeds", "Cleo Dunn -- Lyon", "Dev Ellis -- Porto", "Eva Fink -- Graz", "Finn Gale -- Cork",
                      "------> RecordsAffected:-1", "3 -- 99.5000", "2 -- 42.4000", "4 -- 18.0000", "1 -- 14.0000", "1 -- 9.8000",
                      "------> RecordsAffected:2", "---> Action query executed", "Irwin -- Jo", "Kemp -- Lia", "Moss -- Ned"},
                     DirectCast(form.Controls("ListBox1"), ListBox).Items.Cast(Of String)())
        form.Close()
    End Sub

    <Fact>
    Sub Job2PrintsTheOutputParameters()
        RunJob2()
    End Sub

    <Fact>
    Sub Job2AcceptsAProcedureThatIsAlreadyThere()
        ' With the procedure already present, a CREATE of the same name fails with error 2714, yet
        ' the output checked must still match the plain run.
        Execute("CREATE PROCEDURE OutputTitleInfoByTID AS SELECT @Title=title, @Type=type, @Price=price, @Advance=advance FROM titles WHERE title_id=@TID RETURN @@ROWCOUNT")
        RunJob2()
    End Sub

    <Fact>
    Sub Job2DropsTheProcedureWhenReadingFails()
        ' When this body runs, SELECT 1 gives a row, and the second statement then fails in SQLite
        ' on the missing table, so reading fails partway.
        Execute("CREATE PROCEDURE OutputTitleInfoByTID AS SELECT 1 SELECT * FROM missing")
        Dim t As New Timer With {.Enabled = True}
        ' The timer ticks inside the message box's own loop and closes it as the second open form,
        ' which lets Show return.
        AddHandler t.Tick, Sub() Application.OpenForms(1).Close() ' the MsgBox
        Call New DataReader_to_Fetch_OUTPUT_Parms.Form1().Show()
        t.Dispose()
        ' The drop is expected to throw, showing that the procedure is no longer there after the
        ' failed read.
        Assert.Throws(Of SqlClient.SqlException)(Sub() Execute("Drop Procedure OutputTitleInfoByTID"))
    End Sub

    ' Job 2 prints its lines and leaves no procedure behind.
    Sub RunJob2()
        Dim output As New IO.StringWriter, listener As New TextWriterTraceListener(output)
        Trace.Listeners.Add(listener)
        Dim form As New DataReader_to_Fetch_OUTPUT_Parms.Form1()
        form.Show()
        form.Close()
        Trace.Listeners.Remove(listener)
        ' Splitting on line feeds and dropping empty entries leaves one entry per traced line, in
        ' the order written.
        Assert.Equal({"@ReturnValue:1", "@Title:Ledgers Without Tears", "@Type:business", "@Advance:5000.0000", "@Price:19.9900", "@Advance:5000.0000"}, output.ToString().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Throws(Of SqlClient.SqlException)(Sub() Execute("Drop Procedure OutputTitleInfoByTID"))
    End Sub

    Sub Execute(sql As String)
        Using cn As New SqlClient.SqlConnection("server=demoserver;database=Pubs;integrated security=sspi")
            cn.Open()
            Call New SqlClient.SqlCommand(sql, cn).ExecuteNonQuery()
        End Using
    End Sub
End Class
