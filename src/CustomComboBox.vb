' A ComboBox that filters typed and pasted characters by a width mode or a regular expression,
' limits its text to a Shift_JIS byte count, can move focus on Enter, and tracks changes against a
' snapshot. OnKeyPress checks typed characters. Pastes are caught by subclassing the inner edit
' box in OnHandleCreated, which sends WM_PASTE to onPaste instead of the default paste. Typing and
' pasting share InputMode, RegexText (through InputModeRegex) and MaxByteLength, so a rule change
' applies to both.
Imports System.ComponentModel
Imports System.Media
Imports System.Runtime.InteropServices

<ToolboxBitmap(GetType(CustomComboBox), "Bitmap.CustomComboBox.bmp")> _
<System.ComponentModel.LicenseProvider(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomComboBox
    Inherits System.Windows.Forms.ComboBox
    Implements CustomInterface.IEnterToNextControl, CustomInterface.IOriginalValueChanged
    Private _license As System.ComponentModel.License = Nothing
    Public Sub New()
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _license = System.ComponentModel.LicenseManager.Validate(GetType(CustomComboBox), Me)

    End Sub
    Private Sub CustomComboBox_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If Not _license Is Nothing Then
            _license.Dispose()
            _license = Nothing
        End If
    End Sub

    Private _IsEnterToNextControl As Boolean = False

    <Browsable(True)> _
    <DefaultValue(False)> _
    <Category("カスタム")> _
    <Description("Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　既定値：False")> _
    Public Property IsEnterToNextControl() As Boolean Implements CustomInterface.IEnterToNextControl.IsEnterToNextControl
        Get
            Return _IsEnterToNextControl
        End Get
        Set(ByVal value As Boolean)
            _IsEnterToNextControl = value
        End Set
    End Property


    ''' <summary>
    ''' Zero means no byte limit, because OnKeyPress and onPaste apply the limit only when it is
    ''' above zero.
    ''' </summary>
    Private _MaxByteLength As Integer = 0

    <Category("カスタム")> _
    <Browsable(True)> _
    <DefaultValue(0)> _
    <Description("ユーザーがテキスト ボックス コントロールに入力または貼り付けできる最大バイト数を取得または設定します。既定値は0です。0 未満の値は、既定値の 0 にリセットされます。")> _
    Public Property MaxByteLength() As Integer
        Get
            Return _MaxByteLength
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            _MaxByteLength = value
        End Set
    End Property


    Private _RegexText As String = String.Empty

    <Browsable(True)> _
    <DefaultValue("")> _
    <Category("カスタム")> _
    <Description(" ユーザーがコントロールに入力または貼り付けできる文字を正規表現で示した値を取得または設定します。既定値はなし。【例】半角数字：[0-9]、半角カナ:[ｦ-ﾟ]、半角和文記号＋半角カナ:[｡-ﾟ]、全角カナ:[ァ-ヴー]、ひらがな:[ぁ-ん]、ひらがな+全角カナ:[ぁ-ヴー]")> _
    Public Property RegexText() As String
        Get
            Return _RegexText
        End Get
        Set(ByVal value As String)
            _RegexText = value
        End Set
    End Property

    Private _OriginalValue As Object = Nothing
    <Browsable(False)> _
    Public ReadOnly Property IsOriginalValueChanged() As Boolean Implements CustomInterface.IOriginalValueChanged.IsOriginalValueChanged
        Get
            Dim Result As Boolean = False

            ' Before SetOriginalValue runs, the original is Nothing and no change is ever
            ' reported. With no selected item, the typed Text is compared instead, so free text
            ' typed over the list is still tracked.
            If _OriginalValue IsNot Nothing Then '初期値が設定されている場合
                If SelectedItem Is Nothing Then
                    If Me.Text.Equals(_OriginalValue) = False Then Result = True
                Else
                    If SelectedItem.Equals(_OriginalValue) = False Then Result = True
                End If
            End If
            Return Result
        End Get
    End Property

    Private _InputMode As InputModeType = InputModeType.Custom

    <Category("カスタム")> _
    <Description("ユーザーがコントロールに入力または貼り付けできる文字を示した値を取得または設定します。既定値はInputModeType.Custom。")> _
    <Browsable(True)> _
    <DefaultValue(GetType(InputModeType), "Custom")> _
    Public Property InputMode() As InputModeType
        Get
            Return _InputMode
        End Get
        Set(ByVal value As InputModeType)
            _InputMode = value
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property OriginalValue() As Object
        Get
            Return _OriginalValue
        End Get
    End Property

    Private ReadOnly Property InputModeRegex() As String
        Get
            Dim Result As String = String.Empty

            ' Custom uses RegexText as typed. Any other mode reads the TextAttribute on its enum
            ' member. A member without one gives Nothing, which VB string comparison treats as
            ' empty, so IsMatchRegexPattern and GetMatchRegexString then accept every character.
            If Me.InputMode = InputModeType.Custom Then
                Result = _RegexText
            Else
                Result = Attributes.TextAttribute.GetText(_InputMode)
            End If

            Return Result
        End Get
    End Property


    Public Sub SetOriginalValue() Implements CustomInterface.IOriginalValueChanged.SetOriginalValue
        ' The snapshot prefers the item object, then SelectedValue, then the typed Text.
        If Me.SelectedItem IsNot Nothing Then
            _OriginalValue = Me.SelectedItem
        ElseIf Me.SelectedValue IsNot Nothing Then
            _OriginalValue = Me.SelectedValue
        Else
            _OriginalValue = Me.Text
        End If
    End Sub


#Region "貼り付け、MaxByteLength対応"

    ' 別のウィンドウへの参照を保持する
    Private Class EditBoxWindow
        Inherits NativeWindow

        Private _parentComboBox As CustomComboBox

        ''' <summary>
        ''' Hooks the edit box inside the combo so pastes can be filtered. The handle is released,
        ''' and this hook unsubscribed, when the combo's handle is destroyed.
        ''' </summary>
        Public Sub New(ByVal parentComboBox As CustomComboBox)
            _parentComboBox = parentComboBox
            ' 親ウィンドウの破棄をハンドルするためにイベントを追加
            AddHandler parentComboBox.HandleDestroyed, AddressOf OnHandleDestroyed
        End Sub

        ''' <summary>
        ''' Releasing the handle ends the subclassing, and removing the handler drops the combo's
        ''' reference to this wrapper. A recreated combo handle runs OnHandleCreated again and
        ''' installs a new wrapper.
        ''' </summary>
        Private Sub OnHandleDestroyed(ByVal sender As Object, ByVal e As EventArgs)
            ' 親のウィンドウハンドルが無効になったのでハンドルを開放
            Me.ReleaseHandle()
            RemoveHandler _parentComboBox.HandleDestroyed, AddressOf OnHandleDestroyed
        End Sub

        ' 子のウィンドウはこのプロシージャを介してすべてのウィンドウ メッセージを受け取ります
        <Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Select Case m.Msg
                Case WM_PASTE
                    _parentComboBox.onPaste(New EventArgs())
                    ' Setting Msg to zero marks the paste as consumed, so the check below skips
                    ' the default WndProc. The edit box never pastes by itself; onPaste inserts
                    ' the filtered text instead. Every other message passes through unchanged.
                    m.Msg = 0
            End Select

            If m.Msg > 0 Then MyBase.WndProc(m)
        End Sub

    End Class


    ''' <summary>
    ''' Field order and types mirror the Win32 COMBOBOXINFO structure so it can be marshalled to
    ''' GetComboBoxInfo. Reordering the fields would corrupt the call.
    ''' </summary>
    Private Structure ComboBoxInfo
        Public Size As Integer
        Public RectItem As Rectangle
        Public RectButton As Rectangle
        Public ButtonState As Integer
        Public ComboBoxHandle As IntPtr
        Public EditBoxHandle As IntPtr
        Public ListBoxHandle As IntPtr
    End Structure

    <Runtime.InteropServices.DllImport("USER32.DLL")> _
    Private Shared Function GetComboBoxInfo(ByVal comboBoxHandle As IntPtr, ByRef pComboBoxInfo As ComboBoxInfo) As Boolean
    End Function


    Private Const WM_PASTE As Integer = 770


    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        Dim comboBoxEditor As EditBoxWindow
        Dim info As New ComboBoxInfo

        MyBase.OnHandleCreated(e)

        ' GetComboBoxInfo requires the size field to hold the structure's byte size before the
        ' call.
        info.Size = System.Runtime.InteropServices.Marshal.SizeOf(info)

        ' GetComboBoxInfo で情報を得るのに失敗した場合は、処理を抜ける
        If Not GetComboBoxInfo(Me.Handle, info) Then Return

        ' Sometimes we get a null ptr
        If info.EditBoxHandle.Equals(IntPtr.Zero) Then
            ' Styles without an editable part, such as DropDownList, have no edit child, so no
            ' paste hook is installed.
            Return
        End If

        ' Now get the handle and create the new NativeWindow for the child
        comboBoxEditor = New EditBoxWindow(Me)
        comboBoxEditor.AssignHandle(info.EditBoxHandle)
    End Sub
#End Region

    Protected Overrides Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso _IsEnterToNextControl Then
            Dim forward As Boolean = Not (e.Modifiers = Keys.Shift)
            Me.FindForm().SelectNextControl(Me, forward, True, True, True)
            e.Handled = True
        End If
        MyBase.OnKeyDown(e)
    End Sub


    Protected Overrides Sub OnKeyPress(e As System.Windows.Forms.KeyPressEventArgs)
        'Enterキーでホイスル表示されるのを防ぐ
        If _IsEnterToNextControl AndAlso e.KeyChar = ControlChars.Cr Then
            ' Swallowing the carriage return stops the beep Enter would otherwise cause. The focus
            ' move itself happens in OnKeyDown.
            e.Handled = True
        End If

        '制御文字は正規表現チェックから除く。
        If Char.IsControl(e.KeyChar) Then
            ' Control characters such as Backspace skip both the character filter and the byte
            ' check, so deleting always works.
            MyBase.OnKeyPress(e)
            Exit Sub
        End If

        ' Han and Zen test the character's Shift_JIS width. Every other mode, Custom included,
        ' tests it against InputModeRegex, where an empty pattern accepts anything.
        Select Case _InputMode
            Case InputModeType.Han
                If Tool.IsNarrow(e.KeyChar) = False Then e.Handled = True
            Case InputModeType.Zen
                If Tool.IsWide(e.KeyChar) = False Then e.Handled = True
            Case Else
                If Tool.IsMatchRegexPattern(e.KeyChar, InputModeRegex) = False Then e.Handled = True
        End Select

        If _MaxByteLength > 0 Then
            ' The check builds the text as it would be after the key: the selection is removed and
            ' the character inserted at the caret. For example, with limit 4, text あa (3 bytes)
            ' and no selection, typing い gives あaい at 5 bytes, so the key is rejected with a beep.
            Dim BeforeText As String = Me.Text
            BeforeText = BeforeText.Remove(Me.SelectionStart, Me.SelectionLength) 'カットもしくは更新となる部分を置換、削除する
            BeforeText = BeforeText.Insert(Me.SelectionStart, e.KeyChar) '新しい文字を追加する。
            If Tool.IsBelowMaxByteLength(BeforeText, _MaxByteLength) = False Then
                SystemSounds.Beep.Play()
                e.Handled = True
            End If
        End If


        MyBase.OnKeyPress(e)
    End Sub

    Protected Overridable Sub onPaste(ByVal e As EventArgs)
        Dim Obj As IDataObject = Clipboard.GetDataObject()
        If Not Obj.GetDataPresent(DataFormats.Text) Then Exit Sub

        Dim st As String = Obj.GetData(DataFormats.Text).ToString()
        If st Is Nothing Then Exit Sub
        ' Pasted text is filtered character by character, not rejected whole, so disallowed
        ' characters are dropped and the rest kept.
        Select Case _InputMode
            Case InputModeType.Han
                st = Tool.GetNarrowString(st)
            Case InputModeType.Zen
                st = Tool.GetWideString(st)
            Case Else
                st = Tool.GetMatchRegexString(st, InputModeRegex)
        End Select

        If _MaxByteLength > 0 Then
            Dim sjis = System.Text.Encoding.GetEncoding("Shift_JIS")
            ' The room left is the limit minus the bytes that remain once the selection is
            ' replaced. For example, with limit 10 and text abcdef (6 bytes) with cd selected, 10
            ' - (6 - 2) = 6 bytes may be pasted. If the text already fills the limit, the room is
            ' zero or less and GetMaxByteString yields an empty string.
            Dim AfterLength As Integer = _MaxByteLength - (sjis.GetByteCount(Me.Text) - sjis.GetByteCount(Me.SelectedText))
            st = Tool.GetMaxByteString(st, AfterLength)
        End If

        ' Assigning SelectedText replaces the selection, or inserts at the caret, with the
        ' filtered text.
        Me.SelectedText = st
    End Sub
End Class
