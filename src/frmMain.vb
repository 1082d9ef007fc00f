' A daily schedule planner: the calendar chooses a day, that day's entries sit in a checked list
' saved as one XML file per date, and a free-text memo is kept in a separate text file. On load
' the memo is read, the group box is titled and the current day's entries are loaded. When the
' date changes, the outgoing day is saved before curItemDate moves, so each list lands in its own
' day's file. Entries are "HH:MM text" strings built by AddItem, and editing and selection cut
' them apart by fixed character positions.
Imports System.Xml
Imports System.IO

Partial Public Class frmMain

	Const FILE_NAME As String = ".\schedule"
	''' <summary>
	''' The day whose entries the list holds; MakeItemFilename builds the file name from it, so it
	''' must change only after the list is saved.
	''' </summary>
	Dim curItemDate As DateTime = New DateTime()
	Dim curItemHour As Integer
	Dim curItemMin As Integer

	Public Sub New()
		MyBase.New()

		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()
	End Sub

	<STAThread()> Public Shared Sub Main()
		System.Windows.Forms.Application.Run(New frmMain())
	End Sub

	Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		txtItem.Text = ""
		curItemDate = CalendarCtrl.SelectionStart.Date
		Dim dt As DateTime = DateTime.Now()
		curItemHour = dt.Hour
		curItemMin = dt.Minute

		LoadMemoData()
		DisplayDate()
		LoadItemData()
		EnableBtn()
	End Sub

	'終了ボタン
	Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
		ExitApp()
	End Sub

	'[終了]
	Private Sub mnuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileExit.Click
		ExitApp()
	End Sub

	Private Sub ExitApp()
		SaveMemoData()
		SaveItemData()

		Dim i As Integer
		For i = 0 To Me.MdiChildren.Length - 1
			Me.MdiChildren(i).Close()
		Next

		Application.Exit()
	End Sub

	'日付変更時
	Private Sub CalendarCtrl_DateChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles CalendarCtrl.DateChanged
		' Saving must come before curItemDate is updated below, or the previous day's entries
		' would be written into the new day's file.
		SaveItemData()

		txtItem.Text = ""
		DisplayDate()
		curItemDate = CalendarCtrl.SelectionStart()
		LoadItemData()
	End Sub

	'項目追加
	Private Sub btnAddItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddItem.Click
		Dim dt As DateTime = DateTime.Now()
		Dim itemdlg As frmItem = New frmItem(curItemDate, dt.Hour, dt.Minute, "")

		If itemdlg.ShowDialog(Me) = DialogResult.OK Then
			AddItem(itemdlg.hour, itemdlg.min, itemdlg.itemdata)
		End If
		itemdlg.Dispose()
	End Sub

	'項目削除
	Private Sub btnDelItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelItem.Click
		If MessageBox.Show("チェックされている項目を削除します。", "削除", MessageBoxButtons.OKCancel) <> DialogResult.OK Then
			Return
		End If
		Dim i As Integer
		' Removes from the highest checked index down, so each removal leaves the lower indices
		' still to be removed unchanged.
		For i = (Me.chkListSched.CheckedIndices.Count - 1) To 0 Step -1
			Me.chkListSched.Items.RemoveAt(Me.chkListSched.CheckedIndices(i))
		Next
	End Sub

	'項目編集
	Private Sub btnEditItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditItem.Click
		Dim selindex As Integer = chkListSched.SelectedIndex
		If selindex < 0 Then
			MessageBox.Show("編集する項目を選択してください。")
			Return
		End If

		Dim s As String = chkListSched.Items(selindex).ToString()
		Dim dt As DateTime = CalendarCtrl.SelectionStart()
		' Reads the layout AddItem writes: hour at characters 0-1, minute at 3-4, text from index
		' 6. For example, "09:05 Meeting" gives 9, 5 and "Meeting".
		Dim h As Integer = Int32.Parse(s.Substring(0, 2))
		Dim m As Integer = Int32.Parse(s.Substring(3, 2))
		Dim len As Integer = s.Length
		Dim txt As String = s.Substring(6, len - 6)
		Dim itemdlg As frmItem = New frmItem(dt, h, m, txt)

		If itemdlg.ShowDialog = DialogResult.OK Then
			' The old entry is removed and a new one appended, so an edited entry moves to the end
			' of the list, and an empty text just deletes it.
			chkListSched.Items.RemoveAt(selindex)
			If itemdlg.itemdata.Length > 0 Then
				AddItem(itemdlg.hour, itemdlg.min, itemdlg.itemdata)
			End If
		End If
		itemdlg.Dispose()
	End Sub

	'項目選択
	Private Sub chkListSched_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkListSched.SelectedIndexChanged
		EnableBtn()

		Dim selindex As Integer = chkListSched.SelectedIndex
		If selindex < 0 Then
			Return
		End If

		Dim s As String = chkListSched.Items(selindex).ToString()
		Dim len As Integer = s.Length
		' Shows only the text part, skipping the six-character "HH:MM " prefix.
		txtItem.Text = s.Substring(6, len - 6)
	End Sub

	'項目レコードが入ったxmlファイルへの書き込み
	Private Sub SaveItemData()
		Dim itemCount As Integer = chkListSched.Items.Count
		Dim filename As String = MakeItemFilename()
		' With no entries nothing is written, and a file saved for this day before is deleted.
		If itemCount < 1 Then
			File.Delete(filename)
			Return
		End If

		Dim xmlw As XmlTextWriter = Nothing
		Try
			xmlw = New XmlTextWriter(filename, Nothing)
			xmlw.WriteStartDocument(True)
			xmlw.WriteStartElement("DateData")
			Dim i As Integer
			Dim s As String
			' Every item is written, checked or not; the check state is not stored.
			For i = 0 To itemCount - 1
				s = chkListSched.Items(i).ToString()
				xmlw.WriteElementString("item", s)
			Next
			xmlw.WriteEndElement()
			xmlw.WriteEndDocument()
		Finally
			If Not (xmlw Is Nothing) Then
				xmlw.Close()
			End If
		End Try
	End Sub

	'項目レコードが入ったxmlファイルの読み込み
	Private Sub LoadItemData()
		chkListSched.Items.Clear()
		Dim filename As String = MakeItemFilename()
		If IO.File.Exists(filename) = False Then
			Return
		End If
		Dim xmlr As XmlTextReader = Nothing
		Try
			xmlr = New XmlTextReader(filename)
			xmlr.XmlResolver = Nothing
			' Consumes the DateData start tag. The loop then reads item elements until
			' ReadElementString throws at the closing tag, which ends the loop.
			xmlr.ReadStartElement("DateData")
			xmlr.WhitespaceHandling = WhitespaceHandling.None
			xmlr.MoveToContent()
			While True
				Dim s As String
				Try
					s = xmlr.ReadElementString("item")
				Catch
					Exit While
				End Try
				' Every loaded entry starts checked, because no check state is saved.
				chkListSched.Items.Add(s, True)
			End While
		Finally
			xmlr.Close()
		End Try
	End Sub

	'日付用のxmlファイル名 "YYYYMMDD.xml"
	Private Function MakeItemFilename() As String
		' Four-digit year, then two-digit month and day, so files sort by date. The name has no
		' folder, so it resolves against the working directory.
		Dim filename As String = String.Format("{0:yyyy}{0:MM}{0:dd}.xml", curItemDate)
		Return filename
	End Function

	'日付の表示
	Private Sub DisplayDate()
		Dim dt As DateTime = CalendarCtrl.SelectionStart.Date
		Dim s As String
		Dim y As Integer
		Dim m As Integer
		Dim d As Integer
		Dim temp(7) As String
		y = dt.Year
		temp(0) = y.ToString
		temp(1) = "年"
		m = dt.Month
		temp(2) = m.ToString
		temp(3) = "月"
		d = dt.Day
		temp(4) = d.ToString
		temp(5) = "日"
		' The DayOfWeek enum name, such as "Monday", is appended right after 日.
		temp(6) = dt.DayOfWeek.ToString
		temp(7) = "の予定"
		s = String.Concat(temp)

		grpSched.Text = s
	End Sub

	''' <summary>
	''' Edit needs a selected entry, and Delete needs at least one checked entry.
	''' </summary>
	Private Sub EnableBtn()
		If chkListSched.SelectedIndex < 0 Then
			btnEditItem.Enabled = False
		Else
			btnEditItem.Enabled = True
		End If
		If chkListSched.CheckedItems.Count < 1 Then
			btnDelItem.Enabled = False
		Else
			btnDelItem.Enabled = True
		End If
	End Sub

	Private Sub AddItem(ByVal h As Integer, ByVal m As Integer, ByVal txt As String)
		' D2 zero-pads: hour 9 and minute 5 give "09:05 ", and the trailing space is why parsing
		' starts the text at index 6.
		Dim sh As String = String.Format("{0:D2}:{1:D2} ", h, m)
		Dim s As String = sh + txt
		chkListSched.Items.Add(s, True)
	End Sub

	Private Sub SaveMemoData()
		Dim FILE_NAME As String = ".\schedule.dat"
		Dim Writer As TextWriter

		' CreateText replaces any earlier memo file.
		Writer = File.CreateText(FILE_NAME)
		Writer.Write(txtMemo.Text)
		Writer.Close()
	End Sub

	Private Sub LoadMemoData()
		Dim FILE_NAME As String = ".\schedule.dat"
		txtMemo.Text = ""

		If File.Exists(FILE_NAME) = False Then
			Return
		End If

		Dim line As String
		Dim reader As StreamReader
		reader = File.OpenText(FILE_NAME)
		While True
			line = reader.ReadLine()
			If line Is Nothing Then
				Exit While
			End If
			' Each line is re-added with CRLF, so the loaded memo always ends with a line break.
			txtMemo.Text += line + vbCrLf
		End While

		reader.Close()
	End Sub

End Class
