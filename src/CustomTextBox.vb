' Limits typed and pasted characters by an input mode: narrow characters, wide characters, or a
' regular expression. A Shift_JIS byte count can limit them as well. Keystrokes are checked in
' OnKeyPress, and the byte test runs against the text the key would produce. WM_PASTE is caught in
' WndProc and sent to onPaste, which runs the clipboard text through the matching Tool routine
' before inserting it. The text is snapshotted on each focus entry for IsValueChanged, while
' SetOriginalValue keeps a separate baseline that only the caller moves, for
' IsOriginalValueChanged.
Imports System.ComponentModel
Imports Renbeto.BrireTro.Attributes
Imports Renbeto.BrireTro.CustomInterface
Imports System.Text

''' <summary>
''' カスタムテキストクラス
''' </summary>
<ToolboxBitmap(GetType(CustomTextBox), "Bitmap.CustomTextBox.bmp")> _
<LicenseProviderAttribute(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomTextBox
    Implements IOriginalValueChanged, IEnterToNextControl

    Private _license As License = Nothing

#Region "Dispose"

    Public Sub New()
        InitializeComponent()

        ' Throws when no valid license is granted; the license is held until the Disposed handler
        ' releases it and clears the field.
        Me._license = LicenseManager.Validate(GetType(CustomTextBox), Me)

    End Sub

    Private Sub CustomTextBox_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If Me._license IsNot Nothing Then
            Me._license.Dispose()
            Me._license = Nothing
        End If
    End Sub


#End Region

#Region "変数"
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　既定値：移動しない
    ''' </summary>
    <Category("カスタム")> _
    <Browsable(True)> _
    <DefaultValue(False)> _
    <Description("Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　既定値：移動しない")> _
    Public Property IsEnterToNextControl() As Boolean Implements IEnterToNextControl.IsEnterToNextControl
        Set(ByVal value As Boolean)
            Me._IsEnterToNextControl = value
        End Set
        Get
            Return Me._IsEnterToNextControl
        End Get
    End Property
    Private _IsEnterToNextControl As Boolean = False

#End Region

#Region "変数"
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' コントロールの元の値が現在の値（Text）から変更されているかを判断する値を取得します。
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property IsOriginalValueChanged() As Boolean Implements IOriginalValueChanged.IsOriginalValueChanged
        Get
            Dim retValue As Boolean = False
            ' Reports False until SetOriginalValue has been called; afterwards any ordinal,
            ' case-sensitive difference from the baseline counts as a change.
            If Not Me._OriginalValue Is Nothing Then
                If Me.Text.Equals(Me._OriginalValue) = False Then
                    retValue = True
                End If
            End If

            Return retValue
        End Get
    End Property

    ''' <summary>
    ''' コントロールの元の値を取得します。
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property OriginalValue() As String
        Get
            Return Me._OriginalValue
        End Get
    End Property
    Private _OriginalValue As String = Nothing

#End Region

#Region "メソッド"

    ''' <summary>
    ''' コントロールの元の値にするために、現在の値（Text）を設定します。
    ''' </summary>
    Public Sub SetOriginalValue() Implements IOriginalValueChanged.SetOriginalValue
        ' Sets the baseline that IsOriginalValueChanged compares against; focus changes never move
        ' it.
        Me._OriginalValue = Me.Text
    End Sub

#End Region

#Region "変数"

    Private Const WM_PASTE As Integer = &H302


#End Region

#Region "プロパティ"

    ''' <summary>
    ''' ユーザーがテキスト ボックス コントロールに入力または貼り付けできる最大バイト数を取得または設定します。既定値は0です。0 未満の値は、既定値の 0 にリセットされます。
    ''' </summary>
    <Category("カスタム")> _
    <DefaultValue(0)> _
    <Browsable(True)> _
    <Description("ユーザーがテキスト ボックス コントロールに入力または貼り付けできる最大バイト数を取得または設定します。既定値は0です。0 未満の値は、既定値の 0 にリセットされます。")> _
    Public Property MaxByteLength() As Integer
        Set(ByVal value As Integer)

            ' Negative limits are clamped to 0, and 0 turns the byte checks for keys and pastes
            ' off.
            If value < 0 Then
                value = 0
            End If

            Me._MaxByteLength = value
        End Set
        Get
            Return Me._MaxByteLength
        End Get
    End Property
    Private _MaxByteLength As Integer = 0


    ''' <summary>
    ''' ユーザーがコントロールに入力または貼り付けできる文字を正規表現で示した値を取得または設定します。
    '''  InputCharプロパティが[Custom]の場合のみ有効です。それ以外は無視されます。
    ''' </summary>
    <Description(" ユーザーがコントロールに入力または貼り付けできる文字を正規表現で示した値を取得または設定します。既定値はなし。InputCharプロパティが[Custom]の場合のみ有効です。それ以外は無視されます。【例】郵便番号又は電話番号：[0-9]|-、メールアドレス[a-z]|@|-|_|\\.")> _
    <Browsable(True)> _
    <Category("カスタム")> _
    <DefaultValue("")> _
    Public Property RegexText() As String
        Get
            Return Me._RegexText
        End Get
        Set(ByVal value As String)
            Me._RegexText = value
        End Set
    End Property
    ''' <summary>
    ''' Read only through InputModeRegex, and only while InputMode is Custom.
    ''' </summary>
    Private _RegexText As String = String.Empty

#End Region

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim isPasteHandled As Boolean = False

        ' WM_PASTE is consumed here and never reaches the base procedure, so onPaste alone decides
        ' what is inserted; every other message is passed on.
        Select Case m.Msg
            Case WM_PASTE
                Me.onPaste(New EventArgs())
                isPasteHandled = True
        End Select

        If isPasteHandled = False Then
            MyBase.WndProc(m)
        End If

    End Sub

#Region "イベント"

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        'Enterで次のコントロールへ移動
        If e.KeyCode = Keys.Enter AndAlso _IsEnterToNextControl = True Then
            ' In a multiline box Enter keeps its newline meaning and the method returns without
            ' calling the base handler.
            If Me.Multiline = True Then
                Return
            End If
            ' Shift+Enter moves backward in tab order, any other modifier combination forward,
            ' wrapping at the ends.
            Dim forward As Boolean = Not (e.Modifiers = Keys.Shift)
            Me.FindForm.SelectNextControl(Me, forward, True, True, True)
            e.Handled = True
        End If

        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        'Enterキーが押された時に音が鳴るのを回避するために破棄する。
        If _IsEnterToNextControl = True AndAlso Me.Multiline = False AndAlso e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            ' Swallows the Return character that follows a focus-moving Enter so the box does not
            ' beep.
            e.Handled = True
        End If

        '制御文字だった場合、入力制御を行わずに終了
        If Char.IsControl(e.KeyChar) = True Then
            MyBase.OnKeyPress(e)
            Return
        End If

        ' Han accepts only characters Tool.IsNarrow approves and Zen only those Tool.IsWide
        ' approves; every other mode, Custom included, matches the character against
        ' InputModeRegex.
        Select Case Me._InputMode
            Case InputModeType.Han
                If Tool.IsNarrow(e.KeyChar) = False Then
                    e.Handled = True
                End If
            Case InputModeType.Zen
                If Tool.IsWide(e.KeyChar) = False Then
                    e.Handled = True
                End If
            Case Else
                If Tool.IsMatchRegexPattern(e.KeyChar, InputModeRegex) = False Then
                    e.Handled = True
                End If
        End Select

        '最大バイト数を超えないかを調べる
        If Me._MaxByteLength > 0 Then

            Dim textStr As String = Me.Text

            ' Simulates the text after this keystroke: the selection is removed and the character
            ' inserted at the caret, e.g. "abcde" with "cd" selected and "x" typed gives "abxe".
            textStr = textStr.Remove(Me.SelectionStart, Me.SelectionLength)
            textStr = textStr.Insert(Me.SelectionStart, e.KeyChar)

            ' When the simulated text is over the limit, the key is dropped with a beep and the
            ' existing text is cut to the limit by Tool.GetMaxByteString; this runs even when the
            ' mode check already rejected the key.
            If Tool.IsBelowMaxByteLength(textStr, Me._MaxByteLength) = False Then
                System.Media.SystemSounds.Beep.Play()
                Me.Text = Tool.GetMaxByteString(Me.Text, Me._MaxByteLength)
                e.Handled = True
            End If
        End If

        MyBase.OnKeyPress(e)
    End Sub

    Protected Overridable Sub onPaste(ByVal e As EventArgs)
        'クリップボードのデータを取得
        Dim iData As IDataObject = Clipboard.GetDataObject()

        'データがテキストかどうかを調べる
        If iData.GetDataPresent(DataFormats.Text) = False Then
            ' Only clipboard content offered as text is considered; anything else makes the paste
            ' do nothing.
            Return
        End If

        'データを取得する
        Dim strData As String = iData.GetData(DataFormats.Text).ToString()

        'テキストでない時は受け入れない
        If strData Is Nothing Then
            Return
        End If

        ' The whole clipboard string goes through Tool.GetNarrowString, Tool.GetWideString or
        ' Tool.GetMatchRegexString according to the mode, and the result is inserted rather than
        ' the paste being refused.
        Select Case Me._InputMode
            Case InputModeType.Han
                strData = Tool.GetNarrowString(strData)
            Case InputModeType.Zen
                strData = Tool.GetWideString(strData)
            Case Else
                strData = Tool.GetMatchRegexString(strData, InputModeRegex)
        End Select

        '入力制御：最大バイト数
        If Me._MaxByteLength > 0 Then
            'Shift_JISでバイト数を調べる
            Dim enc As Encoding = Encoding.GetEncoding("Shift_JIS")
            ' Bytes still free in Shift_JIS: the limit minus the bytes left once the selection is
            ' replaced, e.g. limit 6 and text "abcd" with "cd" selected gives 6 - (4 - 2) = 4.
            Dim availableByte As Integer = Me._MaxByteLength - (enc.GetByteCount(Me.Text) - enc.GetByteCount(Me.SelectedText))
            strData = Tool.GetMaxByteString(strData, availableByte)
        End If

        ' Replaces the selection, or inserts at the caret, with the filtered and trimmed string.
        Me.SelectedText = strData

    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        ' Snapshot taken on every focus entry, which IsValueChanged compares against.
        Me._BeforeEditValue = Me.Text
        MyBase.OnEnter(e)
    End Sub

#End Region

    Private _BeforeEditValue As String = Nothing
    ''' <summary>
    ''' False before the control first gains focus; afterwards True whenever Text differs from the
    ''' value captured at the latest focus entry, independent of the SetOriginalValue baseline.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property IsValueChanged() As Boolean
        Get
            Dim retValue As Boolean = False
            If Me._BeforeEditValue IsNot Nothing Then
                If Me._BeforeEditValue.Equals(Me.Text) = False Then
                    retValue = True
                End If
            End If
            Return retValue
        End Get
    End Property


    ''' <summary>
    ''' ユーザーがコントロールに入力または貼り付けできる文字を示した値を取得または設定します。
    ''' </summary>
    <DefaultValue(GetType(InputModeType), "Custom")> _
    <Browsable(True)> _
    <Category("カスタム")> _
    <Description("ユーザーがコントロールに入力または貼り付けできる文字を示した値を取得または設定します。既定値はInputModeType.Custom。")> _
    Public Property InputMode() As InputModeType
        Set(ByVal value As InputModeType)
            Me._InputMode = value
        End Set
        Get
            Return Me._InputMode
        End Get
    End Property
    Private _InputMode As InputModeType = InputModeType.Custom

    Private ReadOnly Property InputModeRegex() As String
        Get
            Dim retText As String = String.Empty
            ' Custom uses RegexText as is; any other mode gets the pattern TextAttribute.GetText
            ' returns for that enum value.
            If Me.InputMode = InputModeType.Custom Then
                retText = Me._RegexText
            Else
                retText = TextAttribute.GetText(Me._InputMode)
            End If
            Return retText
        End Get
    End Property

End Class
