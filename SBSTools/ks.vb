Namespace SBSTools
    ' Database functions on SysVar.DBCon.
    Public Module ks000
        ' A command on DBCon with the values as parameters @p0, @p1, ...
        Friend Function NewCmd(sql As String, tra As IDbTransaction, ParamArray values() As Object) As IDbCommand
            ' Values bind by position, so the SQL must use @p0, @p1 and so on in the order the
            ' values are passed; SQLDirect and GetDataSql pass none and get a command without
            ' parameters.
            Dim c = DBCon.CreateCommand()
            c.CommandText = sql
            c.Transaction = tra
            For i = 0 To values.Length - 1
                Dim p = c.CreateParameter()
                p.ParameterName = "@p" & i
                ' Nothing is bound as an empty string, not as NULL, so "col = @p0" then finds
                ' empty texts; DBNull.Value is not Nothing and passes through as NULL.
                p.Value = If(values(i), "")
                c.Parameters.Add(p)
            Next
            Return c
        End Function

        ' First column of the first row, Nothing when there is none.
        Friend Function Scalar(sql As String, ParamArray values() As Object) As Object
            Using c = NewCmd(sql, Nothing, values)
                Dim v = c.ExecuteScalar()
                ' ExecuteScalar gives Nothing for no row and DBNull for a NULL column; both come
                ' back as Nothing, which is why callers append & "" to get an empty string.
                Return If(IsDBNull(v), Nothing, v)
            End Using
        End Function

        ' A single table or view name becomes SELECT * FROM name [WHERE param].
        Public Sub GetTVWSql(ByRef sql As String, param As String, x As Object)
            Dim s = Trim(sql)
            ' Split() splits on whitespace, so only a single word counts as a name: "ORDERS" with
            ' param "id > 5" becomes "SELECT * FROM ORDERS WHERE id > 5", while a full statement
            ' or an empty text stays unchanged; param goes in as raw SQL.
            If s = "" OrElse s.Split().Length > 1 Then Return
            sql = "SELECT * FROM " & s & If(Trim(param) = "", "", " WHERE " & param)
        End Sub

        ' Result of sql as table tableName in a new DataSet; errTxt "true", or the message and Nothing.
        Public Function GetDataSql(tableName As String, sql As String, ByRef cmd As Object, tra As IDbTransaction,
                                   ByRef errTxt As String, x As Object) As DataSet
            Try
                Dim c = NewCmd(sql, tra)
                ' cmd is handed back before the reader runs, so the caller receives it even when
                ' the query fails; it is not disposed here.
                cmd = c
                Dim ds As New DataSet
                Using r = c.ExecuteReader()
                    ds.Tables.Add(tableName).Load(r)
                End Using
                ' Success is signalled by the text "true", not by an empty string; on failure
                ' errTxt holds the exception message and the error goes to SQLErr.log in the temp
                ' folder.
                errTxt = "true"
                Return ds
            Catch ex As Exception
                errTxt = ex.Message
                MsgLog("GetDataSql " & tableName & ": " & ex.Message & " " & sql, "SQLErr", EventLogEntryType.Error)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs a statement without parameters or results, with the same errTxt rule as GetDataSql;
        ''' when showMsg is True, a failure is also shown in a message box titled caller.
        ''' </summary>
        Public Function SQLDirect(sql As String, caller As String, tra As IDbTransaction, ByRef errTxt As String, showMsg As Boolean) As Boolean
            Try
                Using c = NewCmd(sql, tra)
                    c.ExecuteNonQuery()
                End Using
                errTxt = "true"
                Return True
            Catch ex As Exception
                errTxt = ex.Message
                MsgLog(caller & ": " & ex.Message & " " & sql, "SQLErr", EventLogEntryType.Error)
                If showMsg Then MessageBox.Show(ex.Message, caller)
                Return False
            End Try
        End Function

        ' Work table for grid rows: <t>_User, <t>_ID, <t>_Num1..10, <t>_Text1..10, <t>_Date1..10.
        Public Function CreateTableTmp(tableName As String, deleteOld As Boolean) As Boolean
            ' Every column carries the table name as a prefix: "T1" gives T1_User and T1_ID, then
            ' T1_Num1, T1_Text1 and T1_Date1 through T1_Date10, 32 columns in all, with dates kept
            ' as text; an existing table is left as it is.
            Dim t = tableName, sql = "CREATE TABLE IF NOT EXISTS " & t & " (" & t & "_User text, " & t & "_ID integer"
            For n = 1 To 10
                sql &= ", " & t & "_Num" & n & " double precision, " & t & "_Text" & n & " text, " & t & "_Date" & n & " text"
            Next
            Try
                Using c = NewCmd(sql & ")", Nothing)
                    c.ExecuteNonQuery()
                End Using
                If deleteOld Then
                    ' Only the current user's rows are removed and the rows of other users stay;
                    ' this runs outside any transaction.
                    Using c = NewCmd("DELETE FROM " & t & " WHERE " & t & "_User = @p0", Nothing, G_User.UserId)
                        c.ExecuteNonQuery()
                    End Using
                End If
                ' Create and delete share one Try, so a failing delete returns False although the
                ' table exists by then.
                Return True
            Catch ex As Exception
                MsgLog("CreateTableTmp " & t & ": " & ex.Message, "SQLErr", EventLogEntryType.Error)
                Return False
            End Try
        End Function
    End Module

    Public Module ks001
        Public Function T900GetValue(key As String) As String
            Return Scalar("SELECT T900_Value FROM T900 WHERE T900_Key = @p0", key) & ""
        End Function

        Public Function GetUserGroup(user As CLA_User) As String
            Return Scalar("SELECT S001_Group FROM S001 WHERE S001_UserId = @p0", user.UserId) & ""
        End Function

        ' The configuration's XML, Nothing when there is no row.
        Public Function S997Read(group As String, applKz As String, name As String, type As String, x As Object) As XmlDocument
            Dim s = Scalar("SELECT S997_Xml FROM S997 WHERE S997_Group = @p0 AND S997_ApplKz = @p1 AND S997_Name = @p2 AND S997_Type = @p3",
                           group, applKz, name, type)
            ' No row or a NULL column gives Nothing; text that is not well-formed XML makes
            ' LoadXml throw to the caller.
            If s Is Nothing Then Return Nothing
            S997Read = New XmlDocument
            S997Read.LoadXml(s)
        End Function

        ' The text; else the default when not empty, else the key.
        Public Function GetText(lang As String, type As String, key As String, x1 As Object, x2 As Object, [default] As String) As String
            Dim s = Scalar("SELECT S998_Text FROM S998 WHERE S998_Lang = @p0 AND S998_Type = @p1 AND S998_Key = @p2", lang, type, key)
            If s IsNot Nothing Then Return s
            ' An empty S998_Text is returned as it is, and only a missing row or NULL falls back;
            ' Msg with no MSG text for msgNo therefore shows the number itself.
            Return If([default] <> "", [default], key)
        End Function

        ' The printer settings row, or the defaults; never Nothing.
        Public Function P030Get(userId As String, hostName As String, applKz As String, param As String) As CLA_PrinterSettings
            Dim ps As New CLA_PrinterSettings
            Using c = NewCmd("SELECT P030_PrinterName, P030_Orientation, P030_Copies, P030_PageVon, P030_PageBis, P030_Preview, P030_Zoom FROM P030" &
                             " WHERE P030_UserId = @p0 AND P030_HostName = @p1 AND P030_ApplKz = @p2 AND P030_Param = @p3", Nothing, userId, hostName, applKz, param),
                  r = c.ExecuteReader()
                ' Only the first row is read, and there is no ORDER BY, so when several rows
                ' match, the database decides which one comes first.
                If r.Read() Then
                    Dim v = Function(i As Integer, d As Object) If(r.IsDBNull(i), d, r(i))
                    ps.PrinterName = v(0, ps.PrinterName)
                    ps.Orientation = v(1, ps.Orientation)
                    ps.Copies = v(2, ps.Copies)
                    ps.PageVon = v(3, ps.PageVon)
                    ps.PageBis = v(4, ps.PageBis)
                    ' A NULL column passes the Boolean default True, which becomes the text "True"
                    ' and is in the list of StrToBoolean; a stored "1" or "ja" also gives True,
                    ' and anything else gives False.
                    ps.Preview = StrToBoolean(v(5, ps.Preview))
                    ps.Zoom = v(6, ps.Zoom)
                End If
            End Using
            Return ps
        End Function
    End Module
End Namespace
