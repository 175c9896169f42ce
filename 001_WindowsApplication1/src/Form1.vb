' On form load, joins several SQL statements into one batch, runs it through a single command and
' walks every result set it returns. The form-level flags carry the loop state: bolRows says
' whether the current result set has a row already read, and bolMoreResults whether another set
' follows. ProcessRows is only called with the reader positioned on a row, and it adds each row's
' first two columns to ListBox1.
Imports System.Data.SqlClient
Imports System.ComponentModel


Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Global vars
    Dim cn As SqlClient.SqlConnection
    Dim bolRows As Boolean
    Dim bolMoreResults As Boolean

    <STAThread()> Public Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The connection to *your* database
            cn = New SqlConnection("data source=demoserver;integrated security=yes;initial catalog=Northwind")
            Dim arrstrSQLs As String() = New String() {"SELECT TOP 5 ContactName, City FROM Customers WHERE Fax IS NULL", _
                                                        " SELECT Top 5 OrderID, UnitPrice FROM [Order Details] ORDER BY UnitPrice desc ", _
                                                        " SELECT TOP 5 OrderID, UnitPrice FROM [Order Details] WHERE 1=0 ", _
                                                        " UPDATE Region SET RegionID =  -1 WHERE RegionDescription = 'Unknown' ", _
                                                        " DELETE Region WHERE RegionID = -1  ", _
                                                        " SELECT TOP 5 LastName, FirstName, Region " & _
                                                        " FROM Employees"}

            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder

            ' Each statement after the first starts with a space, so plain concatenation keeps
            ' them separate in the batch.
            For Each strSQL As String In arrstrSQLs
                sb.Append(strSQL)
            Next

            Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand(sb.ToString, cn)
            Dim dr As SqlClient.SqlDataReader
            cn.Open()

            ' iterate through the results
            ' Loop to handle each statement's result
            dr = cm.ExecuteReader(CommandBehavior.CloseConnection)
            ' Primes the first result set, because ProcessRows expects the current row to be
            ' already read.
            bolRows = dr.Read
            Do
                ' Loop through the rows
                If bolRows Then
                    ' Skipped for the "WHERE 1=0" query, whose empty result set leaves bolRows
                    ' False.
                    ProcessRows(dr)
                End If
                ' Advances to the next result set, and when none remains the Do loop ends.
                bolMoreResults = dr.NextResult
                If bolMoreResults Then
                    bolRows = dr.Read ' change the Read for new result set
                End If
            Loop Until Not bolMoreResults
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cn.Close()
        End Try
    End Sub


    Public Sub ProcessRows(ByVal dr As SqlDataReader)
        Try
            ' Show number of rows affected
            ListBox1.Items.Add("------> RecordsAffected:" & dr.RecordsAffected.ToString)
            ' RecordsAffected is -1 until an insert, update or delete has run in the batch.
            If dr.RecordsAffected >= 0 Then
                ListBox1.Items.Add("---> Action query executed")
            End If
            ' Iterate rows in each result
            Do
                ListBox1.Items.Add(dr.GetValue(0).ToString & " -- " & dr.GetValue(1).ToString)
            Loop Until Not dr.Read
        Catch ex As Exception
            MsgBox("Problem reading rows..." & ex.ToString)
        End Try
    End Sub

End Class
