' A dialog for editing one schedule item's date, hour, minute and text. The second constructor
' loads these into the date picker, hour and minute spinners and text box, and the properties read
' the backing fields or write both field and control. Each spinner is mirrored by a text box both
' ways, and the change handlers keep the fields matching the controls. Typed minutes are rounded
' down to a multiple of five. Pressing OK with empty text asks for confirmation and closes with
' Cancel if it is declined.
Partial Public Class frmItem

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

#Region "Added for schedVB"
    ''' <summary>
    ''' These fields back the d, hour and min properties and follow the controls through the
    ''' ValueChanged handlers.
    ''' </summary>
    Private ItemDate As DateTime = Nothing
    Private ItemHour, ItemMin As Integer
    Public Sub New(ByVal curDate As DateTime, ByVal h As Integer, ByVal m As Integer, ByVal txt As String)
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。
        ItemDate = curDate
        ItemHour = h
        ItemMin = m
        ' Setting the control values raises their ValueChanged handlers, which write the same
        ' values back into the fields and fill the mirror text boxes.
        datePicker.Value = ItemDate
        numHour.Value = ItemHour
        numMin.Value = ItemMin
        txtItem.Text = txt
    End Sub

    Private Sub frmItem_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
    Property itemdata() As String
        Get
            Return txtItem.Text
        End Get
        Set(ByVal Value As String)
            txtItem.Text = Value
        End Set
    End Property
    Property d() As DateTime
        Get
            Return ItemDate
        End Get
        Set(ByVal Value As DateTime)
            ItemDate = Value
            datePicker.Value = ItemDate
        End Set
    End Property
    Property hour() As Integer
        Get
            Return ItemHour
        End Get
        Set(ByVal Value As Integer)
            ItemHour = Value
            numHour.Value = ItemHour
        End Set
    End Property
    Property min() As Integer
        Get
            Return ItemMin
        End Get
        Set(ByVal Value As Integer)
            ItemMin = Value
            numMin.Value = ItemMin
        End Set
    End Property

    Private Sub datePicker_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles datePicker.ValueChanged
        ItemDate = datePicker.Value
    End Sub

    Private Sub txtHour_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtHour.TextChanged
        Dim hr As Integer
        ' Non-numeric text, or text outside numHour's Minimum to Maximum, is ignored, so the
        ' spinner keeps its last value.
        If Not Integer.TryParse(txtHour.Text, hr) OrElse hr < numHour.Minimum OrElse hr > numHour.Maximum Then Return
        numHour.Value = hr
    End Sub

    Private Sub numHour_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numHour.ValueChanged
        txtHour.Text = numHour.Value.ToString
        ' The field is parsed from the text just written, so it always equals the spinner's
        ' current value.
        ItemHour = Integer.Parse(txtHour.Text)
    End Sub

    Private Sub txtMin_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMin.TextChanged
        Dim mnt As Integer
        If Not Integer.TryParse(txtMin.Text, mnt) OrElse mnt < numMin.Minimum OrElse mnt > numMin.Maximum Then Return
        ' Int floors the quotient, so 37 becomes Int(7.4) * 5 = 35.
        mnt = Int(mnt / 5) * 5
        numMin.Value = mnt
        ' Rewriting the text with the rounded value settles, because a multiple of five rounds to
        ' itself.
        txtMin.Text = mnt.ToString
    End Sub

    Private Sub numMin_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numMin.ValueChanged
        txtMin.Text = numMin.Value.ToString
        ItemMin = Integer.Parse(txtMin.Text)
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' When declined, the dialog closes with Cancel. When accepted, it closes with OK and the
        ' empty text, which the prompt says deletes the message.
        If txtItem.Text.Length < 1 Then
            Dim res As DialogResult = MessageBox.Show(Me, "メッセージを削除します", "空のメッセージ", MessageBoxButtons.OKCancel)
            If res <> DialogResult.OK Then
                DialogResult = DialogResult.Cancel
                Return
            End If
        End If
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub
#End Region
End Class
