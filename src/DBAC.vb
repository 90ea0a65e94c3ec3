' Wraps one ADO.NET connection, command and data adapter, using Npgsql or OleDb classes depending
' on a database-kind string, and builds SQL fragments whose syntax differs between database kinds.
' The constructor gets the kind and credentials either from the INI file or from a five-element
' array. It passes them to getConStr, which builds the connection string and stores the kind in
' strDataBase; InitializeComponent then uses that kind to create the provider objects and set the
' date delimiter, the concatenation operator and whether transactions are attached to the command.
' OpenDB or OpenDB2 must run before ExecuteReader, ExecuteScalar, ExecuteNonQuery, ExecuteExists
' or Fill, because those reuse the shared cmd and adp that are bound to con there. CloseDB ends
' the session and disposes the private DataSet that holds the table and index lists.
Imports Npgsql
Imports NpgsqlTypes
Imports System.Data.OleDb

Public Class DBAC
    ' //=========================================================================================
    ' // 目的  : DB共通
    ' //=========================================================================================

    Friend con As Object
    ''' <summary>
    ''' Declared As Object, like the other provider fields, so the same field can hold either an
    ''' Npgsql or an OleDb object; every member call on them is late bound and is checked only at
    ''' run time.
    ''' </summary>
    Friend adp As Object
    ''' <summary>
    ''' Shared by every Execute method and by OpenDB's search-path statement; each call overwrites
    ''' CommandText, so statements run one after another through this single command.
    ''' </summary>
    Friend cmd As Object
    ''' <summary>
    ''' Only ExecuteExists stores a reader here, and CloseDB closes it; readers returned by
    ''' ExecuteReader are not kept in this field.
    ''' </summary>
    Friend rdr As Object
    ''' <summary>
    ''' Holds the transaction begun by OpenDB or OpenDB2; committing or rolling it back is left to
    ''' code outside this class.
    ''' </summary>
    Friend trn As Object
    Friend rpr As Object

    ''' <summary>
    ''' Set from element 0 of the array passed to getConStr, and compared in upper case by every
    ''' dialect method and property.
    ''' </summary>
    Private strDataBase As String
    Private connStr As String = ""
    ''' <summary>
    ''' Set to "#" for MDB and "'" otherwise; exposed through DateSepa to delimit date literals.
    ''' </summary>
    Private strDateSeparated As String
    ''' <summary>
    ''' Set to the string concatenation operator, " &amp; " for MDB and " || " otherwise; exposed
    ''' through AndSepa.
    ''' </summary>
    Private strAND As String
    ''' <summary>
    ''' True only for MDB, Oracle and PostgreSQL; when it is False, a transaction begun in OpenDB is
    ''' not attached to cmd.
    ''' </summary>
    Private booTrnsBegin As Boolean

    ''' <summary>
    ''' Receives the "Tables" and "Indexes" tables filled by SetTableList and SetIndexList; CloseDB
    ''' disposes it.
    ''' </summary>
    Private ds As System.Data.DataSet
    Private tblTABLE As System.Data.DataTable
    Private tblINDEX As System.Data.DataTable

    Private booODBC As Boolean

    ''' <summary>
    ''' With no array, reads [DBMODE], [DBSERVER], [SID] and [DBPASS] from the INI file and takes
    ''' the user from GSTR_DBUSER. With an array, the elements must be kind, server, database, user
    ''' and password, in that order. Any exception is rethrown unchanged.
    ''' </summary>
    Sub New(Optional ByVal strDBcon() As String = Nothing, Optional ByVal booODBCconn As Boolean = False)

        Dim objINI As INIT

        objINI = New INIT(GSTR_PATH & GSTR_INI)
        Try

            'ストリング・コンストラクタ追加 2008/06/17
            If IsNothing(strDBcon) = True Then

                'DBMODEから各文字列を取得する
                If objINI.getVal("[DBMODE]").Replace("postgres", "POSTGRESQL") = "POSTGRESQL" Then
                    ' Replace turns a lowercase "postgres" into "POSTGRESQL", so an INI value of
                    ' "postgres" selects this branch. For PostgreSQL the user name is lowercased,
                    ' e.g. "ABC" becomes "abc"; other kinds pass GSTR_DBUSER unchanged.
                    connStr = getConStr(New String() { _
                        objINI.getVal("[DBMODE]").Replace("postgres", "POSTGRESQL"), _
                        objINI.getVal("[DBSERVER]"), _
                        objINI.getVal("[SID]"), _
                        GSTR_DBUSER.ToLower(), _
                        objINI.getVal("[DBPASS]")})
                Else
                    connStr = getConStr(New String() { _
                        objINI.getVal("[DBMODE]").Replace("postgres", "POSTGRESQL"), _
                        objINI.getVal("[DBSERVER]"), _
                        objINI.getVal("[SID]"), _
                        GSTR_DBUSER, _
                        objINI.getVal("[DBPASS]")})
                End If

            Else

                ' The caller's array goes straight to getConStr, which reads elements 0 to 4; a
                ' shorter array raises an exception here.
                connStr = getConStr(strDBcon)
            End If
            'ODBC接続フラグ
            booODBC = False
            ' Must come after getConStr, because InitializeComponent branches on the strDataBase
            ' value that getConStr sets.
            Me.InitializeComponent()

        Catch ex As Exception
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Opens the connection if it is not already open, binds cmd to it and, when booTrn is True,
    ''' begins a transaction. Failures are not rethrown: the error is appended to GSTR_FILE_ERRLOG,
    ''' CloseDB runs and a message box is shown, so the caller receives no return value. OpenDB2
    ''' performs the same steps but returns a Boolean.
    ''' </summary>
    Public Sub OpenDB(Optional ByVal booTrn As Boolean = False)

        Try

            Me.con.ConnectionString = connStr

            ' IsClose treats every state other than Open as closed, so a second call on an open
            ' connection does not open it again.
            If Me.IsClose = True Then Me.con.Open()

            Me.cmd.Connection = Me.con

            If booTrn = True Then
                ' BeginTransaction runs even when booTrnsBegin is False; in that case the
                ' transaction exists only in trn, and statements sent through cmd are not enlisted
                ' in it.
                trn = Me.con.BeginTransaction()
                If booTrnsBegin = True Then
                    Me.cmd.Transaction = trn
                End If
            End If

            ' For user ID 15, combined with a fixed DB user name compared case-insensitively, sets
            ' the PostgreSQL search_path so that unqualified table names resolve through that
            ' schema list. It runs through cmd, so it must come after cmd.Connection is assigned.
            If gintUserID = 15 And GSTR_DBUSER.ToUpper() = "FUJIYA" Then
                ExecuteNonQuery("set search_path to fujiya,public,dict,ctilog,azumaya")
            End If

        Catch ex As Exception

            Dim strMsg As String = ""
            Dim strFile As System.IO.StreamWriter
            ' The log is appended with GSJIS_ENC, with the time on a 24-hour clock.
            strFile = New System.IO.StreamWriter(GSTR_FILE_ERRLOG, True, GSJIS_ENC)
            strMsg = Format(Now(), "yyyy/MM/dd HH:mm:ss") & vbCrLf
            strMsg = strMsg & ex.Message & ex.StackTrace & vbCrLf & vbCrLf
            strFile.Write(strMsg)
            strFile.Close()

            Me.CloseDB()
            MsgBox("データベースに接続できません。", MsgBoxStyle.OkOnly, "メッセージ")

        End Try

    End Sub

    ''' <summary>
    ''' Same steps as OpenDB, but returns True on success and False after a failure, with no message
    ''' box. siName is written into the log entry after the stack trace so the entry carries that
    ''' name.
    ''' </summary>
    Public Function OpenDB2(ByVal booTrn As Boolean, ByVal siName As String) As Boolean

        Dim strMsg As String = ""
        Try

            Me.con.ConnectionString = connStr

            If Me.IsClose = True Then Me.con.Open()

            Me.cmd.Connection = Me.con

            If booTrn = True Then
                trn = Me.con.BeginTransaction()
                If booTrnsBegin = True Then
                    Me.cmd.Transaction = trn
                End If
            End If

            If gintUserID = 15 And GSTR_DBUSER.ToUpper() = "FUJIYA" Then
                ExecuteNonQuery("set search_path to fujiya,public,dict,ctilog,azumaya")
            End If

            Return True

        Catch ex As Exception

            Dim strFile As System.IO.StreamWriter
            strFile = New System.IO.StreamWriter(GSTR_FILE_ERRLOG, True, GSJIS_ENC)
            strMsg = Format(Now(), "yyyy/MM/dd HH:mm:ss") & vbCrLf
            strMsg = strMsg & ex.Message & ex.StackTrace & vbCrLf & siName & vbCrLf
            strFile.Write(strMsg)
            strFile.Close()

            Me.CloseDB()
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Closes the stored reader, then the connection if it is open, then disposes the DataSet and
    ''' the connection. Dispose is first attempted in an inner Try that ignores errors, and
    ''' attempted again in Finally whenever con is set.
    ''' </summary>
    Public Sub CloseDB()
        Try
            ' The reader is closed before the connection it reads from.
            If Not IsNothing(rdr) Then
                rdr.Close()
            End If

            If Not IsNothing(con) AndAlso Me.IsClose = False Then
                con.Close()
            End If

            If Not IsNothing(ds) Then ds.Dispose()

            Try
                con.Dispose()
            Catch ex As Exception
            End Try


        Catch ex As Exception
            Throw
        Finally
            If Not IsNothing(con) Then con.dispose()
        End Try

    End Sub

    Private Sub InitializeComponent()

        Dim siErrMsg As String = ""
        Try

            If booODBC = False And strDataBase.ToUpper() = "ORACLE" Then
            ElseIf booODBC = False And strDataBase.ToUpper() = "MYSQL" Then
            ElseIf booODBC = False And strDataBase.ToUpper() = "POSTGRESQL" Then
                Me.con = New Npgsql.NpgsqlConnection
                Me.cmd = New Npgsql.NpgsqlCommand
                Me.adp = New Npgsql.NpgsqlDataAdapter(CType(cmd, Npgsql.NpgsqlCommand))
            ElseIf strDataBase.ToUpper() = "SQLITE" Then
            Else

                Me.con = New OleDb.OleDbConnection()
                Me.cmd = New OleDb.OleDbCommand()
                Me.adp = New OleDb.OleDbDataAdapter(CType(cmd, OleDb.OleDbCommand))

            End If

            If strDataBase.ToUpper = "MDB" Then
                strDateSeparated = "#"
            Else
                strDateSeparated = "'"
            End If

            If strDataBase.ToUpper = "MDB" Or _
               strDataBase.ToUpper = "ORACLE" Or _
               strDataBase.ToUpper() = "POSTGRESQL" Then
                booTrnsBegin = True
            Else
                booTrnsBegin = False
            End If

            If strDataBase.ToUpper = "MDB" Then
                strAND = " & "
            Else
                strAND = " || "
            End If

        Catch ex As Exception

            If booODBC = True And strDataBase.ToUpper = "POSTGRESQL" Then
                siErrMsg = "PostgreSQL + ODBC はセットアップが必要です。"
            End If
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Wraps a column or expression in the dialect's conversion call; strName is inserted verbatim.
    ''' Example: "a" gives "cast(a as numeric)" on PostgreSQL and "to_number(a)" on Oracle.
    ''' </summary>
    Public Function sqlNumber(ByVal strName As String) As String

        Try

            Select Case strDataBase.ToUpper
                Case "MDB"
                    sqlNumber = "cstr(" & strName & ")"
                Case "ORACLE"
                    sqlNumber = "to_number(" & strName & ")"
                Case "POSTGRESQL"
                    sqlNumber = "cast(" & strName & " as numeric)"
                Case Else
                    sqlNumber = "cast(" & strName & " as numeric)"
            End Select

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' With a format, non-MDB kinds get to_date, e.g. ("d", "YYYYMMDD") gives
    ''' "to_date(d,'YYYYMMDD')". Without one, PostgreSQL gets "cast(d as date)". MDB always gives
    ''' "cdate(d)" and ignores the format. If anything throws, such as strDataBase being Nothing,
    ''' the bare name is returned instead.
    ''' </summary>
    Public Function sqlDate(ByVal strName As String, Optional ByVal strFormat As String = "") As String

        Try

            Select Case strDataBase.ToUpper
                Case "MDB"
                    sqlDate = "cdate(" & strName & ")"
                Case "ORACLE"
                    If strFormat = "" Then
                        sqlDate = "to_date(" & strName & ")"
                    Else
                        sqlDate = "to_date(" & strName & ",'" & strFormat & "')"
                    End If
                Case "POSTGRESQL"
                    If strFormat = "" Then
                        sqlDate = "cast(" & strName & " as date)"
                    Else
                        sqlDate = "to_date(" & strName & ",'" & strFormat & "')"
                    End If
                Case Else
                    If strFormat = "" Then
                        sqlDate = "cast(" & strName & " as date)"
                    Else
                        sqlDate = "to_date(" & strName & ",'" & strFormat & "')"
                    End If
            End Select

        Catch ex As Exception
            sqlDate = strName
        End Try

    End Function

    ''' <summary>
    ''' Converts an expression to text in the current dialect. Example: ("x", "9999") gives
    ''' "to_char(x,'9999')" on Oracle or PostgreSQL and "format(x,'9999')" on MDB. With no format,
    ''' PostgreSQL gets "cast(x as varchar)". Any exception returns the bare name.
    ''' </summary>
    Public Function sqlChar(ByVal strName As String, Optional ByVal strFormat As String = "") As String

        Try

            Select Case strDataBase.ToUpper
                Case "MDB"
                    If strFormat = "" Then
                        sqlChar = "cstr(" & strName & ")"
                    Else
                        sqlChar = "format(" & strName & ",'" & strFormat & "')"
                    End If
                Case "ORACLE"
                    If strFormat = "" Then
                        sqlChar = "to_char(" & strName & ")"
                    Else
                        sqlChar = "to_char(" & strName & ",'" & strFormat & "')"
                    End If
                Case "POSTGRESQL"
                    If strFormat = "" Then
                        sqlChar = "cast(" & strName & " as varchar)"
                    Else
                        sqlChar = "to_char(" & strName & ",'" & strFormat & "')"
                    End If
                Case Else
                    If strFormat = "" Then
                        sqlChar = "cast(" & strName & " as varchar)"
                    Else
                        sqlChar = "to_char(" & strName & ",'" & strFormat & "')"
                    End If
            End Select

        Catch ex As Exception
            sqlChar = strName
        End Try

    End Function

    ''' <summary>
    ''' Even indices hold conditions and odd indices hold their results; a last element at an even
    ''' index becomes the else value. Example: {"a=1","'x'","'y'"} gives " case  when a=1 then 'x'
    ''' else 'y' end " on PostgreSQL and " iif(a=1,'x','y')" on MDB, where each odd element adds one
    ''' closing parenthesis to strEnd.
    ''' </summary>
    Public Function sqlCase(ByRef strArr() As String) As String

        Dim i, intIndex As Integer
        Dim strCase, strEnd As String
        Dim siDBMode As String
        Try

            intIndex = strArr.Length - 1
            ' The / operator divides as floating point, so arrays of 0, 1 or 2 elements give -0.5,
            ' 0 or 0.5 and return an empty string; at least three elements are needed.
            If intIndex / 2 < 1 Then
                sqlCase = ""

                Exit Function
            End If

            siDBMode = strDataBase.ToUpper()
            If siDBMode = "MDB" Then
                strCase = ""
                strEnd = ""
                For i = 0 To intIndex
                    ' (i + 2) Mod 2 equals i Mod 2 for these non-negative indices, so it selects
                    ' the element's parity.
                    Select Case (i + 2) Mod 2
                        Case 0
                            ' A condition slot in the last position has no matching result, so it
                            ' is emitted as the final argument or the else value.
                            If i = intIndex Then
                                strCase &= "," & strArr(i)
                                Exit Select
                            End If
                            If i = 0 Then
                                strCase &= " iif(" & strArr(i)
                                Exit Select
                            End If
                            strCase &= ", iif(" & strArr(i)
                        Case 1
                            strCase &= "," & strArr(i)
                            strEnd &= ")"
                    End Select
                Next
                strCase &= strEnd

            Else
                strCase = " case "
                For i = 0 To intIndex
                    Select Case (i + 2) Mod 2
                        Case 0
                            If i = intIndex Then
                                strCase &= " else " & strArr(i)
                                Exit Select
                            End If
                            strCase &= " when " & strArr(i)
                        Case 1
                            strCase &= " then " & strArr(i)
                    End Select
                Next
                strCase &= " end "
            End If

            sqlCase = strCase

        Catch ex As Exception
            ' On failure, falls back to element 1, which is the first result value.
            sqlCase = strArr(1)
        End Try

    End Function

    ''' <summary>
    ''' Shared helper that substitutes objNullValue when the value is DBNull or Nothing, and
    ''' otherwise returns the value itself. Example: reNull(DBNull.Value, 0) gives 0.
    ''' </summary>
    Public Shared Function reNull(ByVal objValue As Object, ByVal objNullValue As Object) As Object

        Try
            If IsDBNull(objValue) = True Then
                reNull = objNullValue
                Exit Function
            End If

            If IsNothing(objValue) = True Then
                reNull = objNullValue
                Exit Function
            End If

            reNull = objValue
        Catch ex As Exception
            reNull = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Besides returning the string, it stores element 0 in strDataBase, which InitializeComponent
    ''' and every dialect method read. It needs at least five elements, and failures are rethrown. A
    ''' kind not listed below leaves the result empty.
    ''' </summary>
    Private Function getConStr(ByVal strDBcon() As String) As String

        Dim servSTR As String
        Dim dbSTR As String
        Dim pswSTR As String
        Dim usrSTR As String

        getConStr = ""

        Try

            strDataBase = strDBcon(0)

            servSTR = strDBcon(1)
            dbSTR = strDBcon(2)
            usrSTR = strDBcon(3)
            pswSTR = strDBcon(4)

            Select Case strDataBase.ToUpper

                Case "MDB"

                    ' The MDB file path comes from the global GSTR_DBNAME rather than from the
                    ' array; only the password element is used.
                    getConStr = "Provider=Microsoft.ACE.OLEDB.14.0;"
                    getConStr += "Data Source=" & GSTR_DBNAME & ";"
                    getConStr += "Jet OLEDB:Database Password=" & pswSTR & ";"
                    'MDBはユーザIDがタイムアウトで接続失敗のため
                    getConStr += "Persist Security Info=False;"

                Case "ORACLE"
                    ' booODBC still holds its default False when the constructor calls this
                    ' method, because the constructor assigns it only afterwards.
                    If booODBC = False Then

                        getConStr = "User Id=" & usrSTR & ";"
                        getConStr += "Password=" & pswSTR & ";"
                        getConStr += "Data Source=" & dbSTR & ";"

                    Else

                        getConStr = "Provider=MSDAORA;"
                        getConStr += "Data Source=" & dbSTR & ";"
                        getConStr += "User ID=" & usrSTR & ";"
                        getConStr += "Password=" & pswSTR & ";"

                    End If

                Case "MYSQL"
                    getConStr = "Server=" & servSTR & ";"
                    getConStr += "Database=" & dbSTR & ";"
                    getConStr += "Uid=" & usrSTR & ";"
                    getConStr += "Pwd=" & pswSTR & ";"
                    getConStr += "Connect Timeout=30;"

                Case "POSTGRESQL"
                    If booODBC = False Then
                        ' The server element supplies only the host; the port is fixed at 5432,
                        ' and both the connection and command timeouts are 300 seconds.
                        getConStr = "Server=" & servSTR & ";"
                        getConStr += "Port=5432;"
                        getConStr += "Database=" & dbSTR & ";"
                        getConStr += "User ID=" & usrSTR & ";"
                        getConStr += "Password=" & pswSTR & ";"
                        getConStr += "TimeOut=300;"
                        getConStr += "commandTimeOut=300;"
                        getConStr += "Encoding=UTF8;"
                    Else
                        getConStr = "Provider=PostgreSQL OLE DB Provider;"
                        getConStr += "Data Source=" & servSTR & ";"
                        getConStr += "Location=" & dbSTR & ";"
                        getConStr += "User ID=" & usrSTR & ";"
                        getConStr += "Password=" & pswSTR & ";"
                    End If

                Case "PERVASIVESQL"
                    getConStr = "Provider=Pervasive.SQL V8 OLE DB Provider;"
                    getConStr += "Data Source=" & dbSTR & ";"
                    getConStr += "Location=localhost;"
                    getConStr += "Cache Authentication=False;"
                    getConStr += "Encrypt Password=False;"
                    getConStr += "Mask Password=False;"
                    getConStr += "Persist Encrypted=False;"
                    getConStr += "Persist Security Info=False;"
                    getConStr += "Impersonation Level=Anonymous;"
                    getConStr += "Mode=ReadWrite;"
                    getConStr += "Protection Level=None;"
                    getConStr += "Auto Translate=False;"
                    getConStr += "Port=1583;"
                    getConStr += "Pessimistic Read Lock=False;"
                    getConStr += "CommandOnly=False;"
                    getConStr += "DirectOnly=False;"
                    getConStr += "LocalTCP=False"

                Case "SQLSERVER"
                    getConStr = "Provider=SQLOLEDB.1;"
                    getConStr += "Data Source=" & servSTR & ";"
                    getConStr += "User ID=" & usrSTR & ";"
                    getConStr += "Password=" & pswSTR & ";"
                    getConStr += "Initial Catalog=" & dbSTR & ";"

                Case "SQLITE"
                    getConStr = "Version=3;" & _
                            "Data Source=" & dbSTR & ";" & _
                            "New=False;" & _
                            "Compress=True;"

                Case "PARADOX"
                    getConStr = "Provider=Microsoft.Jet.OLEDB.4.0;"
                    getConStr += "Data Source=" & dbSTR & ";"
                    getConStr += "Extended Properties=Paradox 5.x;"

            End Select

            Return getConStr

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Maps a generic type name to a column type for the current kind; unknown names pass through
    ''' unchanged. Example: ("varchar", 40) gives "VARCHAR(40)" on PostgreSQL and "VARCHAR2(40)" on
    ''' Oracle. intSize is read only in those two string cases.
    ''' </summary>
    Public Function SQLType(ByVal strType As String, Optional ByVal intSize As Integer = 255) As String

        Try

            Select Case strType.ToUpper
                Case "INT", "NUMBER", "NUMERIC", "INTEGER"
                    Select Case strDataBase.ToUpper
                        Case "MDB", "SQLSERVER"
                            SQLType = "Int"
                        Case "ORACLE"
                            SQLType = "NUMBER"
                        Case "MYSQL"
                            SQLType = "Int"
                        Case "POSTGRESQL"
                            SQLType = "NUMERIC"
                        Case Else
                            SQLType = "NUMERIC"
                    End Select

                Case "STRING", "VARCHAR2", "VARCHAR", "TEXT"
                    Select Case strDataBase.ToUpper
                        Case "MDB", "SQLSERVER"
                            SQLType = "STRING"
                        Case "ORACLE"
                            SQLType = "VARCHAR2(" & intSize & ")"
                        Case "MYSQL"
                            SQLType = "STRING"
                        Case "POSTGRESQL"
                            SQLType = "VARCHAR(" & intSize & ")"
                        Case Else
                            SQLType = "TEXT"
                    End Select

                ' Select Case takes the first match, and "NUMBER" and "NUMERIC" already match the
                ' first case, so only "DOUBLE" reaches this branch.
                Case "DOUBLE", "NUMBER", "NUMERIC"
                    Select Case strDataBase.ToUpper
                        Case "MDB", "SQLSERVER"
                            SQLType = "Double"
                        Case "ORACLE"
                            SQLType = "NUMBER"
                        Case "MYSQL"
                            SQLType = "Double"
                        Case "POSTGRESQL"
                            SQLType = "NUMERIC"
                        Case Else
                            SQLType = "NUMERIC"
                    End Select

                Case "DATETIME", "TIMESTAMP(6)", "TIMESTAMP"
                    Select Case strDataBase.ToUpper
                        Case "MDB", "SQLSERVER"
                            SQLType = "DateTime"
                        Case "ORACLE"
                            SQLType = "TIMESTAMP(6)"
                        Case "MYSQL"
                            SQLType = "DateTime"
                        Case "POSTGRESQL"
                            SQLType = "TIMESTAMP"
                        Case Else
                            SQLType = "TIMESTAMP"
                    End Select

                Case "DATE"
                    Select Case strDataBase.ToUpper
                        Case "MDB", "SQLSERVER"
                            SQLType = "DateTime"
                        Case "ORACLE"
                            SQLType = "DATE"
                        Case "MYSQL"
                            SQLType = "DateTime"
                        Case "POSTGRESQL"
                            SQLType = "DATE"
                        Case Else
                            SQLType = "DATE"
                    End Select

                Case "BYTE[]", "OLEOBJECT", "BLOB", "IMAGE"
                    Select Case strDataBase.ToUpper
                        Case "MDB", "SQLSERVER"
                            SQLType = "OLEOBJECT"
                        Case "ORACLE"
                            SQLType = "BLOB"
                        Case "MYSQL"
                            SQLType = "BLOB"
                        Case "POSTGRESQL"
                            SQLType = "BYTEA"
                        Case Else
                            SQLType = "BLOB"
                    End Select

                Case Else
                    Return strType
            End Select

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reloads the table list on every call, then counts rows whose TABLE_NAME equals the given
    ''' name in all upper case or all lower case. A name stored in mixed case matches only if it
    ''' equals one of those two forms.
    ''' </summary>
    Public Function IsTableExist(ByVal strTableName As String) As Boolean

        Dim strWhere As String

        Try

            IsTableExist = False

            If Me.SetTableList = True Then
                strWhere = "TABLE_NAME = '" & strTableName.ToUpper() & "'"
                strWhere &= " or TABLE_NAME = '" & strTableName.ToLower() & "'"
                ' reNull guards Compute's result, which is then compared with 0.
                If reNull(tblTABLE.Compute("count(TABLE_NAME)", strWhere), 0) > 0 Then
                    IsTableExist = True
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reloads tblTABLE. Oracle reads USER_TABLES; PostgreSQL lists the current schema's tables,
    ''' with TABLENAME aliased to TABLE_NAME so IsTableExist's filter works for both. Other kinds
    ''' call GetOleDbSchemaTable, which needs con to be an open OleDbConnection.
    ''' </summary>
    Private Function SetTableList() As Boolean

        Dim siSQL As String
        Try

            If IsNothing(ds) Then
                ds = New DataSet()
            End If

            If Not IsNothing(tblTABLE) Then
                ' Fill appends rows, so the old rows are cleared first; otherwise repeated calls
                ' would accumulate duplicates in the "Tables" table.
                tblTABLE.Clear()
            End If

            Select Case strDataBase.ToUpper

                Case "ORACLE"
                    siSQL = "select * from USER_TABLES"
                    adp.SelectCommand.CommandText = siSQL
                    adp.Fill(ds, "Tables")
                    tblTABLE = ds.Tables("Tables")

                Case "POSTGRESQL"
                    siSQL = "select TABLENAME as TABLE_NAME"
                    siSQL &= " from PG_TABLES"
                    siSQL &= " where schemaname = (select current_schema)"
                    adp.SelectCommand.CommandText = siSQL
                    adp.Fill(ds, "Tables")
                    tblTABLE = ds.Tables("Tables")

                Case Else
                    tblTABLE = con.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                    ds.Tables.Add(tblTABLE)

            End Select

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Creates the "Indexes" table once, with columns TABLE_NAME, INDEX_NAME, PRIMARY_KEY, UNIQUE
    ''' and COLUMN_NAME, and clears it on later calls. It then fills that table with one of the
    ''' queries below, or replaces it with the OleDb schema table.
    ''' </summary>
    Private Function SetIndexList() As Boolean

        Dim siSQL As String
        Try

            If IsNothing(ds) Then
                ds = New DataSet()
            End If

            If Not IsNothing(tblINDEX) Then
                tblINDEX.Clear()
            Else
                tblINDEX = New System.Data.DataTable("Indexes")
                tblINDEX.Columns.Add("TABLE_NAME", GetType(System.String))
                tblINDEX.Columns.Add("INDEX_NAME", GetType(System.String))
                tblINDEX.Columns.Add("PRIMARY_KEY", GetType(System.Boolean))
                tblINDEX.Columns.Add("UNIQUE", GetType(System.Boolean))
                tblINDEX.Columns.Add("COLUMN_NAME", GetType(System.String))
                ds.Tables.Add(tblINDEX)
            End If

            Select Case strDataBase.ToUpper

                Case "ORACLE"

                    ' siSQL starts as Nothing, and &= treats Nothing as an empty string.
                    siSQL &= "select"
                    siSQL &= " a.TABLE_NAME"
                    siSQL &= ",a.INDEX_NAME"
                    siSQL &= ",case when b.CONSTRAINT_TYPE = 'P' then 1 else 0 end as PRIMARY_KEY"
                    siSQL &= ",case when c.UNIQUENESS = 'UNIQUE' then 1 else 0 end as ""UNIQUE"""
                    siSQL &= ",a.COLUMN_NAME"
                    siSQL &= " from (USER_IND_COLUMNS a"
                    ' A constraint of type 'P' marks a primary key, and USER_INDEXES supplies the
                    ' uniqueness. The final filter drops tables whose names begin with BIN$.
                    siSQL &= " left outer join USER_CONSTRAINTS b on a.INDEX_NAME = b.CONSTRAINT_NAME)"
                    siSQL &= " left outer join USER_INDEXES c on a.INDEX_NAME = c.INDEX_NAME"
                    siSQL &= " where not a.TABLE_NAME like 'BIN$%'"
                    adp.SelectCommand.CommandText = siSQL
                    adp.Fill(ds, "Indexes")

                Case "POSTGRESQL"
                    siSQL &= "select"
                    siSQL &= " a.tablename as TABLE_NAME"
                    siSQL &= ",a.indexname as INDEX_NAME"
                    siSQL &= ",case when b.constraint_type is null then 0 else 1 end as PRIMARY_KEY"
                    siSQL &= ",case when a.indexdef like 'CREATE UNIQUE%' then 1 else 0 end as ""UNIQUE"""
                    ' The column list is cut out of the index definition text: the greedy regexp
                    ' removes everything up to the last "(" and replace removes ")". For example
                    ' "... USING btree (a, b)" gives "a, b", so a multi-column index yields one
                    ' row holding a comma-separated list.
                    siSQL &= ",replace(regexp_replace(a.indexdef,'^.*\(',''),')','') as COLUMN_NAME"
                    siSQL &= " from pg_indexes a"
                    siSQL &= " left outer join ("
                    siSQL &= " select * from information_schema.table_constraints"
                    siSQL &= " where constraint_type = 'PRIMARY KEY'"
                    siSQL &= ") b on a.indexname = b.constraint_name"
                    siSQL &= " where a.schemaname = (select current_schema)"
                    ' Grouping by every selected expression collapses rows that are identical in
                    ' all five columns.
                    siSQL &= " group by"
                    siSQL &= " a.tablename"
                    siSQL &= ",a.indexname"
                    siSQL &= ",case when b.constraint_type is null then 0 else 1 end"
                    siSQL &= ",case when a.indexdef like 'CREATE UNIQUE%' then 1 else 0 end"
                    siSQL &= ",replace(regexp_replace(a.indexdef,'^.*\(',''),')','')"
                    adp.SelectCommand.CommandText = siSQL
                    adp.Fill(ds, "Indexes")
                    tblINDEX = ds.Tables("Indexes")

                Case Else  ''"MDB", "SQLSERVER", "SQLITE", "MYSQL"

                    ' Here tblINDEX is replaced by the provider's schema table, which is not added
                    ' to ds.
                    tblINDEX = con.GetOleDbSchemaTable(OleDbSchemaGuid.Indexes, New Object() {Nothing, Nothing, Nothing})

            End Select

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Maps a number to a kind name, the inverse of INT_DBMODE; any number outside 0 to 6 maps to
    ''' "MDB".
    ''' </summary>
    Private Function DBModeToDBName(ByVal intDBMode As Integer) As String

        Select Case intDBMode
            Case 0
                Return "MDB"
            Case 1
                Return "ORACLE"
            Case 2
                Return "MYSQL"
            Case 3
                Return "POSTGRESQL"
            Case 4
                Return "PERVASIVESQL"
            Case 5
                Return "SQLSERVER"
            Case 6
                Return "SQLITE"
            Case Else
                Return "MDB"
        End Select

    End Function

    ''' <summary>
    ''' Any state other than Open, such as Connecting or Broken, returns True.
    ''' </summary>
    Public ReadOnly Property IsClose() As Boolean
        Get
            If con.State = ConnectionState.Open Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Changing this value affects the dialect methods only; con, cmd and connStr, which were built
    ''' from the original kind, are left as they are.
    ''' </summary>
    Public Property DataBase() As String
        Get
            Return strDataBase
        End Get
        Set(ByVal strDB As String)
            strDataBase = strDB
        End Set
    End Property

    ''' <summary>
    ''' Numbers the kinds 0 to 6 in the same order as DBModeToDBName; an unrecognised kind returns
    ''' 0, the same as MDB.
    ''' </summary>
    Public ReadOnly Property INT_DBMODE() As Integer
        Get
            Select Case strDataBase.ToUpper
                Case "MDB"
                    Return 0
                Case "ORACLE"
                    Return 1
                Case "MYSQL"
                    Return 2
                Case "POSTGRESQL"
                    Return 3
                Case "PERVASIVESQL"
                    Return 4
                Case "SQLSERVER"
                    Return 5
                Case "SQLITE"
                    Return 6
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Public ReadOnly Property DateSepa() As String
        Get
            Return strDateSeparated
        End Get
    End Property

    Public ReadOnly Property AndSepa() As String
        Get
            Return strAND
        End Get
    End Property

    ''' <summary>
    ''' Each read queries the database again through SetTableList.
    ''' </summary>
    Public ReadOnly Property TableList() As DataTable
        Get
            If Me.SetTableList = True Then Return tblTABLE
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IndexList() As DataTable
        Get
            If Me.SetIndexList = True Then Return tblINDEX
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the provider's reader as Object. The caller owns it and must close it, because it is
    ''' not stored in rdr and so CloseDB does not close it.
    ''' </summary>
    Public Function ExecuteReader(ByVal strSQL As String) As Object

        Try

            cmd.CommandText = strSQL
            ExecuteReader = cmd.ExecuteReader

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the first column of the first row, as the provider supplies it.
    ''' </summary>
    Public Function ExecuteScalar(ByVal strSQL As String) As Object

        Try

            cmd.CommandText = strSQL
            ExecuteScalar = cmd.ExecuteScalar()

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' The parameter ds shadows the class's ds field, so the private DataSet is not touched. A
    ''' Nothing DataSet shows a message and returns without running the query.
    ''' </summary>
    Public Sub Fill(ByVal strSQL As String, ByRef ds As DataSet, ByVal strTbl As String)

        Try

            If IsNothing(ds) Then
                MsgBox("DBAC:Fill DataSetがNothingです。")
                Exit Sub
            End If

            adp.SelectCommand.CommandText = strSQL
            adp.Fill(ds, strTbl)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public Sub Fill(ByVal strSQL As String, ByRef tbl As DataTable)

        Try

            If IsNothing(tbl) Then
                MsgBox("DBAC:Fill DataTableがNothingです。")
                Exit Sub
            End If

            adp.SelectCommand.CommandText = strSQL
            adp.Fill(tbl)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Runs inside the transaction only if OpenDB attached one to cmd.
    ''' </summary>
    Public Sub ExecuteNonQuery(ByVal strSQL As String)

        Try

            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Appends " returning * " unless the text already contains RETURNING anywhere,
    ''' case-insensitively, so that a DML statement yields its affected rows. Example: "update t set
    ''' x=1 where id=5" returns True only if some row matched. The reader is closed in Finally, even
    ''' when HasRows throws.
    ''' </summary>
    Public Function ExecuteExists(ByVal strSQL As String) As Boolean

        Try

            If InStr(strSQL.ToUpper, "RETURNING") = 0 Then
                strSQL &= " returning * "
            End If

            cmd.CommandText = strSQL
            rdr = cmd.ExecuteReader()


            Return rdr.HasRows

        Catch ex As Exception
            Throw
        Finally
            If Not IsNothing(rdr) Then rdr.Close()
            rdr = Nothing
        End Try

    End Function


End Class
