''' <summary>
''' A form that, on load, creates a stored procedure that looks up one title's details, runs it with
''' a fixed title id, and prints its output parameters and return value to the debug output.
''' Afterwards it drops the procedure again. The fields cn and cmd are shared and replaced along the
''' way: CreateTestProcedure gives cn a new connection and leaves it closed, and Load then reopens
''' that connection for the lookup and again for the drop. The procedure must exist before the
''' command runs. The output values are read only after the reader is closed, because SqlClient
''' fills them in only once the reader has been closed.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Code Added to support handler "
    Dim cn As SqlClient.SqlConnection
    Dim cmd As SqlClient.SqlCommand
    Dim da As SqlClient.SqlDataAdapter
    Dim dr As SqlClient.SqlDataReader

#End Region
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'change your connection string as needed. 
            cn = New SqlClient.SqlConnection("server=demoserver;database=Pubs;integrated security=sspi")
            CreateTestProcedure()
            cmd = New SqlClient.SqlCommand("OutputTitleInfoByTID", cn)
            cmd.CommandType = CommandType.StoredProcedure

            With cmd.Parameters
                .Add("@TID", SqlDbType.VarChar, 6).Value = "BU1032"
                .Add("@Title", SqlDbType.VarChar, 80).Direction = ParameterDirection.Output
                .Add("@Type", SqlDbType.VarChar, 40).Direction = ParameterDirection.Output
                .Add("@Price", SqlDbType.Money).Direction = ParameterDirection.Output
                .Add("@Advance", SqlDbType.Money).Direction = ParameterDirection.Output
                .Add("@ReturnValue", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                cn.Open()
                ' CloseConnection closes cn when dr is closed.
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim whileLooping As Boolean
                ' Reads through every row and moves through every result set with NextResult, so
                ' the reader is drained before it is closed.
                whileLooping = dr.Read()
                Do
                    While whileLooping
                        whileLooping = dr.Read()
                    End While
                Loop While dr.NextResult()
                ' Cancel is called before Close so that closing does not have to process any
                ' results still pending.
                cmd.Cancel()
                dr.Close()
                ' @ReturnValue holds RETURN @@Rowcount, the number of rows the lookup matched, for
                ' example 1 when the title id exists and 0 when it does not.
                Debug.WriteLine("@ReturnValue:" & .Item("@ReturnValue").Value.ToString)
                Debug.WriteLine("@Title:" & .Item("@Title").Value.ToString)
                Debug.WriteLine("@Type:" & .Item("@Type").Value.ToString)
                Debug.WriteLine("@Advance:" & .Item("@Advance").Value.ToString)
                Debug.WriteLine("@Price:" & .Item("@Price").Value.ToString)
                Debug.WriteLine("@Advance:" & .Item("@Advance").Value.ToString)
            End With
        Catch Exp As Exception
            MsgBox(Exp.ToString)
        Finally
            ' Runs even after a failure. It reopens the connection that was closed with the reader
            ' and drops the procedure, so the procedure does not stay in the database.
            cn.Close()
            cn.Open()
            cmd = New SqlClient.SqlCommand("Drop Procedure OutputTitleInfoByTID", cn)
            cmd.ExecuteNonQuery()
            cn.Close()
        End Try
    End Sub
    Sub CreateTestProcedure()
        Dim sb As New System.Text.StringBuilder

        Try
            sb.Append("CREATE PROCEDURE OutputTitleInfoByTID")
            sb.Append(" (@TID VarChar(20), @Title Varchar(80) OUTPUT,")
            sb.Append(" @Type char(12) OUTPUT, @Price money OUTPUT, ")
            sb.Append(" @Advance money OUTPUT )")
            sb.Append(" AS SELECT @Title= title,@Type=type, @Price=price,")
            sb.Append(" @Advance=advance")
            sb.Append(" FROM titles WHERE (title_id = @TID)")
            sb.Append(" RETURN @@Rowcount")

            cn = New SqlClient.SqlConnection("server=demoserver;database=Pubs;integrated security=sspi")

            cmd = New SqlClient.SqlCommand(sb.ToString, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch sExp As SqlClient.SqlException
            ' InStr returns a nonzero position when the text is found. A "there is already an
            ' object" error therefore means the procedure already exists, and it is ignored.
            If InStr(sExp.Message, "already an object") Then
                'Q:ok... its already there 
            Else
                MsgBox(sExp.ToString)
            End If
        Catch Exp As Exception
            MsgBox(Exp.ToString)
        Finally
            ' Leaves cn closed, so Load can open it before running the reader.
            cn.Close()
        End Try

    End Sub
End Class
