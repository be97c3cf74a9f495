' Keeps the box to signed decimal numbers. Each keystroke is filtered to minus, dot and digit
' characters. Pastes are caught at the window-message level and filtered the same way. FormatText
' rewrites the stored text with the chosen decimal places and optional thousands separators, and
' colours negative values. The Text setter, the DecimalPlaces, IsThousandsSeparator and
' MinusForeColor setters, and focus loss all run FormatText. Range limits are enforced when text
' is assigned in code and again at validation, where an out-of-range entry is rolled back to the
' text captured on focus entry.
Imports System.ComponentModel
Imports Renbeto.BrireTro.CustomInterface
Imports System.Text

''' <summary>
''' 数字専用テキストボックス
''' </summary>
<ToolboxBitmap(GetType(CustomNumericTextBox), "Bitmap.CustomNumericTextBox.bmp")> _
<LicenseProviderAttribute(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomNumericTextBox
    Implements IEnterToNextControl, IOriginalValueChanged

#Region "変数"

    Private _license As License = Nothing

    Public Sub New()
        InitializeComponent()

        ' LicenseManager.Validate throws a LicenseException when no valid license is granted, so
        ' construction stops before any input settings are applied; the returned license is held
        ' until the Disposed handler releases it.
        Me._license = LicenseManager.Validate(GetType(CustomNumericTextBox), Me)
        ' Every non-control character typed must match this pattern on its own, so only "-", "."
        ' and digits get through; their order is not checked, so text such as "1-2" can be typed
        ' and becomes 0 when the text is next parsed.
        Me.RegexText = "-|\.|[0-9]"
        Me.ImeMode = Windows.Forms.ImeMode.Disable
        Me.TextAlign = HorizontalAlignment.Right
    End Sub

#End Region

#Region "Dispose"

    Private Sub CustomNumericTextBox_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        ' The license is released once and the field cleared, so a repeated Disposed notification
        ' does nothing.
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
    <Description("Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　既定値：移動しない")> _
    <Category("カスタム")> _
    <DefaultValue(False)> _
    <Browsable(True)> _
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

#Region "メソッド"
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
            ' Until SetOriginalValue has been called there is no baseline and the result is False;
            ' afterwards the current text is compared as an ordinal, case-sensitive string, so
            ' "1000" against "1,000" counts as a change.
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
        ' Captures the text as currently displayed, which after FormatText is the formatted form,
        ' as the baseline for IsOriginalValueChanged.
        Me._OriginalValue = Me.Text
    End Sub

#End Region

#Region "変数"
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' 表示する小数点以下の桁数を取得または設定します。既定値は0です。0 未満の値は、既定値の 0 にリセットされます。
    ''' </summary>
    <Description("表示する小数点以下の桁数を取得または設定します。既定値は0です。0 未満の値は、既定値の 0 にリセットされます。")> _
    <DefaultValue(0)> _
    <Browsable(True)> _
    <Category("カスタム")> _
    Public Property DecimalPlaces() As Integer
        Set(ByVal value As Integer)
            ' Negative counts are clamped to 0 rather than rejected, and the new count is applied
            ' to the displayed text at once.
            If value < 0 Then
                value = 0
            End If

            Me._DecimalPlaces = value
            Me.FormatText()
        End Set
        Get
            Return Me._DecimalPlaces
        End Get
    End Property
    Private _DecimalPlaces As Integer = 0


    ''' <summary>
    ''' 入力できる最大値を示す値を取得または設定します。既定値は999,999,999,999です。MinimumValueより小さい値を指定した場合、、ArgumentExceptionをスローします。
    ''' </summary>
    <DefaultValue(GetType(Decimal), "999999999999")> _
    <Browsable(True)> _
    <Description("入力できる最大値を示す値を取得または設定します。既定値は999,999,999,999です。MinimumValueより小さい値を指定した場合、、ArgumentExceptionをスローします。")> _
    <Category("カスタム")> _
    Public Property MaximumValue() As Decimal
        Set(ByVal value As Decimal)
            ' Together with the MinimumValue setter this keeps MinimumValue <= MaximumValue at all
            ' times, so the order of assignment matters: moving from the defaults to
            ' 2,000,000,000,000..3,000,000,000,000 needs MaximumValue set first, since setting
            ' MinimumValue first throws. Neither setter rechecks the current text.
            If value < Me._MinimumValue Then
                Throw New ArgumentException("MinimumValueプロパティ以下の値には設定できません。")
            End If
            Me._MaximumValue = value
        End Set
        Get
            Return Me._MaximumValue
        End Get
    End Property
    Private _MaximumValue As Decimal = 999999999999D


    ''' <summary>
    ''' 入力できる最小値を示す値を取得または設定します。既定値はありません。MaximumValueより大きい値を指定した場合、ArgumentExceptionをスローします。
    ''' </summary>
    <DefaultValue(GetType(Decimal), "-999999999999")> _
    <Browsable(True)> _
    <Description("入力できる最小値を示す値を取得または設定します。既定値はありません。MaximumValueより大きい値を指定した場合、ArgumentExceptionをスローします。")> _
    <Category("カスタム")> _
    Public Property MinimumValue() As Decimal
        Set(ByVal value As Decimal)
            ' Mirrors the MaximumValue check; equal bounds are allowed and leave a single
            ' permitted value.
            If value > Me._MaximumValue Then
                Throw New ArgumentException("MaximumValueプロパティ以上の値には設定できません。")
            End If
            Me._MinimumValue = value
        End Set
        Get
            Return Me._MinimumValue
        End Get
    End Property
    Private _MinimumValue As Decimal = -999999999999D


    ''' <summary>
    ''' 3桁ごとに区切りを挿入するかどうかを取得または設定します。True:挿入する　False:挿入しない　既定値:False　Formatプロパティが設定されている場合はIsThousandsSeparatorプロパティの値は無視されます。
    ''' </summary>
    <Description("3桁ごとに区切りを挿入するかどうかを取得または設定します。True:挿入する　False:挿入しない　既定値:FalseFormatプロパティが設定されている場合はIsThousandsSeparatorプロパティの値は無視されます。")> _
    <DefaultValue(False)> _
    <Category("カスタム")> _
    <Browsable(True)> _
    Public Property IsThousandsSeparator() As Boolean
        Set(ByVal value As Boolean)
            ' Reformats at once, so separators appear or disappear without waiting for focus loss.
            Me._IsThousandsSeparator = value
            Me.FormatText()
        End Set
        Get
            Return Me._IsThousandsSeparator
        End Get
    End Property
    Private _IsThousandsSeparator As Boolean = False


    ''' <summary>
    ''' マイナス値の前景色を示す値を取得または設定します。既定値：SystemColors.ControlText
    ''' </summary>
    <Category("カスタム")> _
    <DefaultValue(GetType(Color), "ControlText")> _
    <Browsable(True)> _
    <Description("マイナス値の前景色を示す値を取得または設定します。既定値：SystemColors.ControlText")> _
    Public Property MinusForeColor() As Color
        Set(ByVal value As Color)
            ' Reformatting reapplies the colour choice, so the change shows immediately when the
            ' current value is negative.
            Me._MinusForeColor = value
            Me.FormatText()
        End Set
        Get
            Return Me._MinusForeColor
        End Get
    End Property
    Private _MinusForeColor As Color = SystemColors.ControlText


    ''' <summary>
    ''' コントロールに関連付けられたテキストです。既定値：SystemColors.ControlText
    ''' </summary>
    <Category("表示")> _
    <Description("コントロールに関連付けられたテキストです。既定値：SystemColors.ControlText")> _
    <DefaultValue("")> _
    <Browsable(False)> _
    Public Overrides Property Text() As String
        Set(ByVal value As String)
            Dim chkDcm As Decimal
            ' A string that does not parse as a Decimal, including Nothing and "", is replaced by
            ' "0" rather than rejected; a value that parses but lies outside
            ' MinimumValue..MaximumValue throws ArgumentOutOfRangeException and leaves the text
            ' unchanged.
            If Decimal.TryParse(value, chkDcm) = False Then
                value = "0"
            End If
            If CDec(value) < Me._MinimumValue OrElse CDec(value) > Me._MaximumValue Then
                Throw New ArgumentOutOfRangeException("'MinimumValue' と 'MaximumValue' の間でなければなりません。")
            End If

            ' The raw value is stored through MyBase first, then FormatText reads it back and
            ' replaces it, e.g. "1234.5" with DecimalPlaces 2 and separators on becomes
            ' "1,234.50".
            MyBase.Text = value
            Me.FormatText()

        End Set
        Get
            Return MyBase.Text
        End Get

    End Property


    ''' <summary>
    ''' このコントロールの値です。
    ''' </summary>
    <Description("このコントロールの値です。")> _
    <DefaultValue(0)> _
    <Category("動作")> _
    <Browsable(True)> _
    Public Property Value() As Decimal
        Set(ByVal value As Decimal)
            ' Goes through the Text setter, so the number is range-checked and formatted like any
            ' assignment from code.
            Me.Text = value.ToString
        End Set
        Get
            'デフォルト値が設定されていない場合や、数値でない場合（"-" だけなど）、強制的に0を設定する。
            Dim chkDcm As Decimal
            ' This getter has a side effect: text that no longer parses, such as a lone "-" or "."
            ' left by typing, is overwritten with "0" (and formatted) before the value is
            ' returned.
            If Decimal.TryParse(Me.Text, chkDcm) = False Then
                Me.Text = "0"
            End If
            Return CDec(Me.Text)
        End Get
    End Property

    ''' <summary>
    ''' テキストを表示するのに使用される、このコンポーネントの前景色です。既定値：SystemColors.ControlText
    ''' </summary>
    <DefaultValue(GetType(Color), "ControlText")> _
    <Category("表示")> _
    <Browsable(False)> _
    <Description("テキストを表示するのに使用される、このコンポーネントの前景色です。既定値：SystemColors.ControlText")> _
    Public Overrides Property ForeColor() As Color
        Set(ByVal value As Color)
            ' The colour is also remembered in _BeforeForeColor so FormatText can restore it once
            ' a value stops being negative.
            MyBase.ForeColor = value
            Me._BeforeForeColor = value
        End Set
        Get
            Return MyBase.ForeColor
        End Get
    End Property

#End Region

#Region "メソッド"
#End Region

#Region "変数"

    ''' <summary>
    ''' Window message for a paste request; WndProc intercepts it.
    ''' </summary>
    Private Const WM_PASTE As Integer = &H302

#End Region

#Region "プロパティ"

    ''' <summary>
    ''' ユーザーがテキスト ボックス コントロールに入力または貼り付けできる最大バイト数を取得または設定します。既定値は0です。0 未満の値は、既定値の 0 にリセットされます。
    ''' </summary>
    Private Property MaxByteLength() As Integer
        Set(ByVal value As Integer)

            If value < 0 Then
                value = 0
            End If

            Me._MaxByteLength = value
        End Set
        Get
            Return Me._MaxByteLength
        End Get
    End Property
    ''' <summary>
    ''' 0 means no byte limit; the key and paste byte checks run only when this is positive.
    ''' </summary>
    Private _MaxByteLength As Integer = 0


    Private Property RegexText() As String
        Get
            Return Me._RegexText
        End Get
        Set(ByVal value As String)
            Me._RegexText = value
        End Set
    End Property

    ''' <summary>
    ''' Empty turns off both the per-key and the paste filtering; the constructor sets the numeric
    ''' pattern.
    ''' </summary>
    Private _RegexText As String = String.Empty

#End Region

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim isPasteHandled As Boolean = False

        Select Case m.Msg
            ' WM_PASTE is consumed here and never reaches the base procedure, so the default paste
            ' does not run and onPaste decides what is inserted; every other message is passed on
            ' unchanged.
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
            ' In a multiline box Enter keeps its newline meaning: the method returns without
            ' marking the key handled and without calling the base handler.
            If Me.Multiline = True Then
                Return
            End If
            ' Shift+Enter moves backward in tab order; any other modifier combination, such as
            ' Ctrl+Enter, moves forward. Only tab-stop controls are visited, nested ones included,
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
            ' Enter still produces a Return character after OnKeyDown; marking it handled on the
            ' same conditions that moved focus keeps the box from beeping.
            e.Handled = True
        End If

        '入力制御：最大バイト
        If _MaxByteLength > 0 _
         AndAlso Char.IsControl(e.KeyChar) = False Then

            Dim textStr As String = Me.Text

            ' Simulates the text as it would be after this keystroke: the selection is removed and
            ' the character inserted at the caret, e.g. "12345" with "34" selected and "9" typed
            ' gives "1295".
            textStr = textStr.Remove(Me.SelectionStart, Me.SelectionLength)
            textStr = textStr.Insert(Me.SelectionStart, e.KeyChar)

            ' Tool.IsBelowMaxByteLength judges the simulated text; when it reports the limit
            ' exceeded, the key is dropped with a system beep.
            If Tool.IsBelowMaxByteLength(textStr, Me._MaxByteLength) = False Then
                System.Media.SystemSounds.Beep.Play()
                e.Handled = True
            End If
        End If

        '入力制御：正規表現　マッチしたらキー入力を許可する
        '対象のキー入力を破棄する
        If Me._RegexText.Length > 0 _
  AndAlso Char.IsControl(e.KeyChar) = False _
  AndAlso Tool.IsMatchRegexPattern(e.KeyChar, Me._RegexText) = False Then
            ' Control characters such as Backspace are never filtered; any other character that
            ' fails to match RegexText is dropped.
            e.Handled = True
        End If

        ' The base handler runs even when Handled is set; that flag is what stops the character
        ' reaching the text.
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

        '入力制御：正規表現　マッチしたらキー入力を許可する
        '対象のキー入力を破棄する
        If Me._RegexText.Length > 0 Then
            ' The clipboard string is passed through Tool.GetMatchRegexString with the same
            ' pattern the key filter uses, and its result is what gets inserted.
            strData = Tool.GetMatchRegexString(strData, Me._RegexText)
        End If

        '入力制御：最大バイト数
        If Me._MaxByteLength > 0 Then
            'Shift_JISでバイト数を調べる
            Dim enc As Encoding = Encoding.GetEncoding("Shift_JIS")
            ' Bytes still free, counted in Shift_JIS: the limit minus the bytes that remain once
            ' the selection is replaced, e.g. limit 10 and text "12345" with "45" selected gives
            ' 10 - (5 - 2) = 7.
            Dim availableByte As Integer = Me._MaxByteLength - (enc.GetByteCount(Me.Text) - enc.GetByteCount(Me.SelectedText))
            strData = Tool.GetMaxByteString(strData, availableByte)
        End If

        ' Assigning SelectedText replaces the selection, or inserts at the caret, without going
        ' through the Text setter, so pasted text is neither range-checked nor formatted until
        ' validation and focus loss.
        Me.SelectedText = strData

    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        ' Snapshot of the text on focus entry; OnValidating restores it when the edited value is
        ' out of range.
        Me._BeforeEditValue = Me.Text
        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As CancelEventArgs)
        ' Reading Value can itself replace unparseable text with "0" before the range test.
        Dim val As Decimal = Me.Value
        If val > Me._MaximumValue OrElse val < Me._MinimumValue Then
            ' The rollback goes through the Text setter, which reformats, and cancelling
            ' Validating keeps focus in the box.
            Me.Text = Me._BeforeEditValue
            e.Cancel = True
        End If

        MyBase.OnValidating(e)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        ' Turns the raw typed text into its display form on the way out, e.g. "-1234" with
        ' separators on becomes "-1,234" and takes the negative colour.
        Me.FormatText()

        MyBase.OnLeave(e)

    End Sub

#End Region

    ''' <summary>
    ''' 3桁ごとに区切りを挿入する
    ''' </summary>
    Private Sub FormatText()
        Dim retDecimal As Decimal
        Dim formatStr As String
        Dim eachDecimalPlace As String

        ' Commas are stripped before parsing so already formatted text such as "1,234.50" can be
        ' formatted again; empty or unparseable text is formatted as 0.
        Dim argStr As String = MyBase.Text.Replace(",", "")
        If String.IsNullOrEmpty(MyBase.Text) _
            OrElse Decimal.TryParse(argStr, retDecimal) = False Then
            argStr = "0"
        End If

        '書式 
        formatStr = "###0"
        If Me._IsThousandsSeparator = True Then
            formatStr = "#,##0"
        End If

        eachDecimalPlace = String.Empty
        If Me._DecimalPlaces > 0 Then
            ' Padding the empty string gives one zero per place, so DecimalPlaces 3 yields
            ' "###0.000" or "#,##0.000", and the format rounds the value to that many places.
            eachDecimalPlace = "." + eachDecimalPlace.PadLeft(Me._DecimalPlaces, "0"c)
        End If

        formatStr += eachDecimalPlace

        ' Written through MyBase so formatting does not re-enter the Text setter and its range
        ' check.
        MyBase.Text = String.Format("{0:" + formatStr + "}", Convert.ToDecimal(argStr))

        ' Value re-parses the text just written; negative numbers get MinusForeColor and others
        ' the colour last assigned through ForeColor.
        If Me.Value < 0 Then
            MyBase.ForeColor = Me.MinusForeColor
        Else
            MyBase.ForeColor = Me._BeforeForeColor
        End If
    End Sub

    Private _BeforeEditValue As String = Nothing
    ''' <summary>
    ''' Taken from the control's fore colour when the instance is built, so there is a colour to
    ''' restore even if ForeColor is never assigned.
    ''' </summary>
    Private _BeforeForeColor As Color = Me.ForeColor

End Class
