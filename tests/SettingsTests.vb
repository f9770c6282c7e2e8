Imports System.Reflection

''' <summary>
''' Tests the options panel: saving options to a settings file and reading them back on the next
''' start, the lower limit on the timer intervals, and clearing the message boxes with Esc.
''' </summary>
Public Class SettingsTests
    Inherits Harness

    <Fact>
    Public Sub SavedOptionsAreReadBackByTheNextStart()
        Dim form = Start()
        form.chkrecvmaindet.Checked = True
        form.optallsend.Checked = True
        form.chkupdatesend.Checked = True
        form.chksaleonly.Checked = True
        form.txtinterevalrecv.Text = "90"
        form.txttimeoutsendrecv.Text = "150"
        form.txtinterevalsend.Text = "120"
        ' Saving shows a message box that has to be closed before the click returns; its text
        ' contains the save button's caption.
        Dim message = CloseMessageBox(Sub() Click(form.cmdsaveopt))
        Assert.Contains(form.cmdsaveopt.Text, message)
        ' The options file holds caption and value pairs: here the chkrecvmaindet caption with 1,
        ' then the chkrecvupdatemain caption with 0.
        Dim lines = File.ReadAllLines(Path.Combine(Folder, "optautosendtoserver"))
        Assert.Equal({form.chkrecvmaindet.Text, "1", form.chkrecvupdatemain.Text, "0"}, lines.Take(4))
        Dim again = Start()
        Assert.Equal({True, False, True, True, True}, {again.chkrecvmaindet.Checked, again.chkrecvupdatemain.Checked, again.optallsend.Checked, again.chkupdatesend.Checked, again.chksaleonly.Checked})
        Assert.Equal({"90", "150", "120"}, {again.txtinterevalrecv.Text, again.txttimeoutsendrecv.Text, again.txtinterevalsend.Text})
        ' Intervals are stored in seconds and set on the timers in milliseconds: 90 gives 90000
        ' and 120 gives 120000.
        Assert.Equal({90000, 120000}, {again.Timerrecv.Interval, again.Timersend.Interval})
    End Sub

    <Fact>
    Public Sub IntervalsUnderSixtySecondsOrNotNumbersBecomeSixty()
        Dim form = Start()
        form.txtinterevalrecv.Text = "5"
        form.txtinterevalsend.Text = "abc"
        For Each box In {form.txtinterevalrecv, form.txtinterevalsend}
            ' Invoking OnLostFocus through reflection raises LostFocus without a real focus
            ' change.
            GetType(Control).GetMethod("OnLostFocus", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {EventArgs.Empty})
        Next
        ' Both 5, below the limit, and "abc", not a number, become 60, so both timers get 60000
        ' ms.
        Assert.Equal({"60", "60"}, {form.txtinterevalrecv.Text, form.txtinterevalsend.Text})
        Assert.Equal({60000, 60000}, {form.Timerrecv.Interval, form.Timersend.Interval})
    End Sub

    <Fact>
    Public Sub EscClearsTheThreeMessageBoxes()
        Dim form = Start()
        form.txtmsgrecv.Text = "a" : form.txtmsgsend.Text = "b" : form.txtmsg.Text = "c"
        ' Esc is delivered as a key-up on the form itself.
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {New KeyEventArgs(Keys.Escape)})
        Assert.Equal("", form.txtmsgrecv.Text & form.txtmsgsend.Text & form.txtmsg.Text)
    End Sub
End Class
