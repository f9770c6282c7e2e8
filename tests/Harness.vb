Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The base of the job tests. It runs Form1 as the program does: settings in a lower-case folder whose path holds
''' "autosendtoserver", that folder as the working folder, the form shown and its controls used.
''' The branch's and the head office's databases are read and laid straight in MariaDB.
''' </summary>
Public MustInherit Class Harness
    Implements IDisposable

    Public Const Branch As String = "ready902melrario"
    Public Const Head As String = "headoffice"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath().ToLowerInvariant(), "autosendtoserver-tests", Guid.NewGuid().ToString("n"))
    Private ReadOnly forms As New List(Of Form1)

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "c:", "logs"))
        File.WriteAllText(Path.Combine(Folder, "importexport"), "127.0.0.1" & vbLf & Head & vbLf)
        File.WriteAllText(Path.Combine(Folder, "dataprog"), "2" & vbLf & "1" & vbLf & "1" & vbLf & "1" & vbLf & "1" & vbLf)
        Directory.SetCurrentDirectory(Folder)
        For Each db In {Branch, Head}
            For Each table In Rows(db, "SELECT table_name FROM information_schema.tables WHERE table_schema=@db", "@db", db)
                Exec(db, "DELETE FROM " & CStr(table(0)))
            Next
        Next
    End Sub

    Public Sub WriteSetting(name As String, text As String)
        File.WriteAllText(Path.Combine(Folder, name), text)
    End Sub

    ''' <summary>A new Form1 in the settings folder, loaded and shown.</summary>
    Public Function Start() As Form1
        Dim form As New Form1()
        forms.Add(form)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>A click as the user gives it: the control's Click event, whatever shows it.</summary>
    Public Shared Sub Click(control As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    Public Shared Sub DoubleClick(control As Control)
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    ''' <summary>Lets the form work (its timers tick) until a condition holds or the seconds pass.</summary>
    Public Shared Sub WaitUntil(condition As Func(Of Boolean), seconds As Integer)
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < until
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>A check box ticked or unticked by the mouse: the click changes it, then MouseUp comes.</summary>
    Public Shared Sub Tick(box As CheckBox, value As Boolean)
        box.Checked = value
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)})
    End Sub

    ''' <summary>Runs an action that raises a modal message box, closes the box and returns the texts it holds.</summary>
    Public Shared Function CloseMessageBox(action As Action) As String
        Dim text As String = Nothing
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms
                                       If Not TypeOf open Is Form1 Then
                                           text = String.Join(" ", open.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
                                               Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) f.GetValue(open)))
                                           timer.Stop()
                                           open.Close()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Stop()
        Return text
    End Function

    ''' <summary>A command on its own connection to a database, its values as parameters: name, value, name, value…</summary>
    Private Shared Function Command(db As String, sql As String, values As Object()) As MySqlCommand
        Dim connection As New MySqlConnection("Server=127.0.0.1;User ID=sqlstandin;Password=sqlstandin;Database=" & db)
        connection.Open()
        Dim result As New MySqlCommand(sql, connection)
        For i = 0 To values.Length - 1 Step 2
            result.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
        Next
        Return result
    End Function

    ''' <summary>Runs SQL with its values as parameters: name, value, name, value…</summary>
    Public Shared Sub Exec(db As String, sql As String, ParamArray values As Object())
        Using command = Harness.Command(db, sql, values), connection = command.Connection
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Rows(db As String, sql As String, ParamArray values As Object()) As List(Of Object())
        Dim result As New List(Of Object())
        Using command = Harness.Command(db, sql, values), connection = command.Connection
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function

    Public Shared Function Scalar(db As String, sql As String, ParamArray values As Object()) As Object
        Dim result = Rows(db, sql, values)
        Return If(result.Count = 0, Nothing, result(0)(0))
    End Function

    ''' <summary>The ids of a table's rows, in order, as one text: "1,2,3".</summary>
    Public Shared Function Ids(db As String, table As String, column As String, Optional where As String = "1=1") As String
        Return String.Join(",", Rows(db, "SELECT " & column & " FROM " & table & " WHERE " & where & " ORDER BY " & column).Select(Function(r) Convert.ToString(r(0))))
    End Function

    ''' <summary>Turns menus of program item 1 on in a database's secmnu.</summary>
    Public Shared Sub Menus(db As String, ParamArray names As String())
        For Each name In names
            Exec(db, "INSERT INTO secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) VALUES (1, 2, 1, @name, 1)", "@name", name)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form In forms
            form.Timersend.Enabled = False
            form.Timerrecv.Enabled = False
            form.Dispose()
        Next
        Application.DoEvents()
    End Sub
End Class
