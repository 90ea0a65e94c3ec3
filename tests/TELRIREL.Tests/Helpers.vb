Imports Npgsql
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal boxes that the code under test opens: a Windows Forms timer on the test's
''' thread closes each message box (keeping its text) and answers each file dialog with SaveAs, or
''' cancels it when SaveAs is Nothing.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Private ReadOnly timer As New Timer With {.Interval = 100}
    Public ReadOnly Messages As New List(Of String)
    Public SaveAs As String

    Public Sub New()
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Messages.Add(Field(f, "msgbox_text"))
                f.Close()
            ElseIf f.GetType().Name = "DialogForm" Then
                Dim dialog As Object = Field(f, "owner")
                If SaveAs Is Nothing Then
                    Field(dialog, "cancelButton").PerformClick()
                Else
                    Field(dialog, "fileNameComboBox").Text = SaveAs
                    Field(dialog, "openSaveButton").PerformClick()
                End If
            End If
        Next
    End Sub

    Private Shared Function Field(o As Object, name As String) As Object
        Dim t As Type = o.GetType()
        Do Until t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance) IsNot Nothing
            t = t.BaseType
        Loop
        Return t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

''' <summary>The test database of setup/startdb.sh, reached as the settings file's user.</summary>
Friend Module Db
    Public Const ConnectionString As String = "Server=127.0.0.1;Port=5432;Database=bravitro;User ID=bravitro;Password=bravitro;Encoding=UTF8"

    ''' <summary>Runs sql with @p0, @p1 ... set to values, and returns the first value.</summary>
    Public Function Exec(sql As String, ParamArray values() As Object) As Object
        Using con As New NpgsqlConnection(ConnectionString)
            con.Open()
            Using cmd As New NpgsqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Reads the settings file as the program does at its start.</summary>
    Public Sub Start()
        GINT_STATE = 0
        Assert.True(initBRAVITRO_LITE(New String() {}))
    End Sub
End Module
