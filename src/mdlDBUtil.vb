' Holds the program's shared database objects and opens and closes them for the provider chosen by
' GINT_DBMODE: Jet OLE DB for mode 0 and Npgsql for mode 3. openDB closes any open connection,
' builds a fresh one, and binds a command and adapter to it; GINT_STATE becomes 1 after openDB, -1
' on failure and 0 after closeDB. getDpendView records and drops the views that read a PostgreSQL
' table, and setDpendView later recreates them from that same DataTable.
Imports System.Data.OleDb
Imports Npgsql


Partial Public Module mdlDBUtil
    ''' <summary>
    ''' These are typed As Object so the same variables can hold either OleDb or Npgsql instances,
    ''' with members resolved at run time.
    ''' </summary>
    Public gcon As Object                   'ADO Connection Object
    Public gadp As Object                   'Adpter
    Public gcmd As Object                   'Command Object
    Public grdr As Object                   'Recorder Object
    Public gtrn As Object                   'Transaction Object
    Public gBackUpExt As String

    'DataBase Open
    Public Sub openDB()
        Dim strDBConn As String

        Try

            ' Mode 0 treats GSTR_DBNAME as a file path; mode 3 treats it as a database on
            ' GSTR_DBSERVER.
            Select Case GINT_DBMODE
                Case 0                  'Access 2000-2003
                    ' As for PostgreSQL, an open connection is closed before being replaced.
                    If Not IsNothing(gcon) AndAlso InStr(gcon.State.ToString.ToUpper, "OPEN") <> 0 Then closeDB()
                    gcon = New OleDbConnection
                    strDBConn = "Provider=Microsoft.Jet.OLEDB.4.0;"
                    strDBConn = strDBConn & "Data Source=" & GSTR_DBNAME & ";"
                    strDBConn = strDBConn & "Jet OLEDB:Database Password=" & GSTR_PASS & ";"
                    strDBConn = strDBConn & "Persist Security Info=False"

                    gcon.ConnectionString = strDBConn
                    gcon.Open()
                    gcmd = New OleDbCommand
                    gcmd.Connection = gcon
                    ' The adapter wraps the shared command, so changing gcmd.CommandText also
                    ' changes what gadp fills from.
                    gadp = New OleDbDataAdapter(CType(gcmd, OleDbCommand))

                Case 2              'Access 2010
                    ' Nothing

                Case 3              'PostgreSQL 9.2.3
                    strDBConn = "Server=" & GSTR_DBSERVER & ";"
                    strDBConn = strDBConn & "Port=5432;"
                    strDBConn = strDBConn & "Database=" & GSTR_DBNAME & ";"
                    ' One account name keeps its case, and every other user name is lowercased, so
                    ' "Sales" is sent as "sales".
                    If GSTR_DBUSER.ToUpper = "BRAVITRO" Then
                        strDBConn = strDBConn & "User ID=" & GSTR_DBUSER & ";"
                    Else
                        strDBConn = strDBConn & "User ID=" & GSTR_DBUSER.ToLower & ";"
                    End If

                    strDBConn = strDBConn & "Password=" & GSTR_PASS & ";"
                    ' TimeOut limits the connection attempt to 300 seconds, and commandTimeOut
                    ' limits each command to 600 seconds.
                    strDBConn = strDBConn & "TimeOut=300;"
                    strDBConn = strDBConn & "commandTimeOut=600;"
                    strDBConn = strDBConn & "Encoding=UTF8;"

                    ' The Then branch is empty, so closeDB runs only when gcon exists and its
                    ' State text contains OPEN.
                    If IsNothing(gcon) = True OrElse _
                            InStr(gcon.State.ToString.ToUpper, "OPEN") = 0 Then
                    Else
                        closeDB()
                    End If

                    gcon = New NpgsqlConnection
                    gcon.ConnectionString = strDBConn
                    gcon.Open()
                    gcmd = New NpgsqlCommand
                    gcmd.Connection = gcon
                    gadp = New NpgsqlDataAdapter(CType(gcmd, NpgsqlCommand))

                    ' For one account the session search path is set, so unqualified names resolve
                    ' through the listed schemas in that order.
                    If GSTR_DBUSER.ToUpper = "DORNEVIA" Then
                        gcmd.CommandText = "set search_path to dornevia,public,dict,ctilog,rennorio"
                        gcmd.ExecuteNonQuery()
                    End If

                Case Else

            End Select

            ' Reached for every mode, including 2 and unmatched values, where no connection is
            ' made.
            GINT_STATE = 1

        Catch ex As Exception
            GINT_STATE = -1
            ERMS(ex, "データベースに接続できません。" & _
                        "[" & GSTR_DBUSER & "@" & GSTR_DBNAME & "]", False)
        End Try
    End Sub

    'DataBase Close
    Public Sub closeDB()
        Try
            If Not IsNothing(grdr) Then
                grdr.Close()
            End If

            gadp = Nothing
            gcmd = Nothing
            gtrn = Nothing

            ' If gcon is Nothing this raises, the error goes to ERMS and GINT_STATE keeps its old
            ' value.
            gcon.Close()
            GC.Collect()

            ' setDpendView reads 0 to decide whether it must open and close a connection itself.
            GINT_STATE = 0
        Catch ex As Exception
            ERMS(ex, "", True)
        End Try
    End Sub

    'Compare Table's List..
    Public Sub ColExistAdd(ByVal strTableName As String, _
                            ByVal strFieldName As String, _
                            ByVal strFieldType As String _
                            )
        ' One-element arrays let a single column go through the array overload.
        Dim strColNames(0) As String
        Dim strColType(0) As String
        Try
            strColNames(0) = strFieldName
            strColType(0) = strFieldType
            ColExistAdd(strTableName, strColNames, strColType)
        Catch ex As Exception
            closeDB()
            ERMS(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Records in dt the name and definition of each view that reads strTable, then drops those
    ''' views so that the table can be altered. Runs on the open connection.
    ''' </summary>
    Private Sub getDpendView(ByVal dt As DataTable, _
                        ByVal strTable As String _
            )
        Dim cmd As New NpgsqlCommand
        Dim dr As DataRow

        cmd.Connection = gcon
        ' Rewrite rules that reference the table are mapped to their views through ev_class, and
        ' only relkind 'v' is kept. Distinct removes repeats when a view uses several columns, and
        ' to_regclass yields null for an unknown name, so then no rows return.
        cmd.CommandText = "select distinct cast(cast(v.oid as regclass) as text) as view_name, pg_get_viewdef(v.oid) as view_def"
        cmd.CommandText &= " from pg_depend d"
        cmd.CommandText &= " inner join pg_rewrite r on r.oid = d.objid"
        cmd.CommandText &= " inner join pg_class v on v.oid = r.ev_class"
        cmd.CommandText &= " where d.refobjid = to_regclass(@table) and v.oid <> d.refobjid and v.relkind = 'v'"
        cmd.Parameters.AddWithValue("table", strTable)
        ' Rows are appended to whatever dt already holds.
        Call New NpgsqlDataAdapter(cmd).Fill(dt)

        For Each dr In dt.Rows
            ' This reuses the shared gcmd, so its previous CommandText is overwritten.
            gcmd.CommandText = "drop view " & dr("view_name")
            gcmd.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Creates again the views that getDpendView recorded in dt. The caller may already have
    ''' closed its connection, so one is opened here when none is open.
    ''' </summary>
    Private Sub setDpendView(ByVal dt As DataTable _
            )
        ' The state is captured before any open, so this method closes only a connection it opened
        ' itself.
        Dim intState As Integer = GINT_STATE
        Dim dr As DataRow

        Try
            ' An empty dt returns without touching the connection.
            If dt.Rows.Count = 0 Then Exit Sub
            If intState = 0 Then openDB()

            For Each dr In dt.Rows
                ' view_name is regclass text, already qualified or quoted as needed for the
                ' current search path.
                gcmd.CommandText = "create view " & dr("view_name") & " as " & dr("view_def")
                gcmd.ExecuteNonQuery()
            Next

            If intState = 0 Then closeDB()
        Catch ex As Exception
            ' A connection opened here is closed before the error is reported.
            If intState = 0 Then closeDB()
            ERMS(ex, "", True)
        End Try
    End Sub


End Module
