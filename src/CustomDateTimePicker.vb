' A DateTimePicker with license validation at construction, optional focus movement on Enter, and
' change tracking. SetOriginalValue snapshots both the displayed Text and the Checked state of the
' optional check box. IsOriginalValueChanged reports a change when either one differs, and reports
' False before the first snapshot.
Imports System.ComponentModel

<ToolboxBitmap(GetType(CustomDateTimePicker), "Bitmap.CustomDateTimePicker.bmp")> _
<System.ComponentModel.LicenseProvider(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomDateTimePicker
    Inherits System.Windows.Forms.DateTimePicker
    Implements CustomInterface.IEnterToNextControl, CustomInterface.IOriginalValueChanged

    Private _license As System.ComponentModel.License = Nothing
    Public Sub New()
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _license = System.ComponentModel.LicenseManager.Validate(GetType(CustomDateTimePicker), Me)

    End Sub

    Private Sub CustomDateTimePicker_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If Not _license Is Nothing Then
            _license.Dispose()
            _license = Nothing
        End If
    End Sub

    Private _IsEnterToNextControl As Boolean = False

    <Category("カスタム")> _
    <Browsable(True)> _
    <Description("Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　初期値：移動しない")> _
    <DefaultValue(False)> _
    Public Property IsEnterToNextControl() As Boolean Implements CustomInterface.IEnterToNextControl.IsEnterToNextControl
        Get
            Return _IsEnterToNextControl
        End Get
        Set(ByVal value As Boolean)
            _IsEnterToNextControl = value
        End Set
    End Property

    Private _OriginalValue As String = Nothing
    Private _OriginalChecked As Nullable(Of Boolean) = Nothing

    <Browsable(False)> _
    Public ReadOnly Property IsOriginalValueChanged() As Boolean Implements CustomInterface.IOriginalValueChanged.IsOriginalValueChanged
        Get
            Dim Result As Boolean = False

            If _OriginalValue IsNot Nothing AndAlso _OriginalChecked IsNot Nothing Then '初期値が設定されている場合
                ' Comparing Text tracks only what the current Format displays. With a date-only
                ' format, changing just the time leaves this False. Toggling the check box counts
                ' even when the date is unchanged.
                If Me.Text.Equals(_OriginalValue) = False OrElse _OriginalChecked.Equals(Me.Checked) = False Then Result = True
            End If
            Return Result
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property OriginalValue() As String
        Get
            Return _OriginalValue
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property OriginalCheck() As Nullable(Of Boolean)
        Get
            Return _OriginalChecked
        End Get
    End Property

    Public Sub SetOriginalValue() Implements CustomInterface.IOriginalValueChanged.SetOriginalValue
        ' Both fields are set together, and IsOriginalValueChanged requires both, so this one call
        ' is all that is needed to start tracking.
        _OriginalValue = Me.Text
        _OriginalChecked = Me.Checked
    End Sub

    Protected Overrides Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso _IsEnterToNextControl Then
            ' Shift+Enter moves back through the tab order, and the base KeyDown still runs
            ' afterwards with Handled set.
            Dim forward As Boolean = Not (e.Modifiers = Keys.Shift)
            Me.FindForm().SelectNextControl(Me, forward, True, True, True)
            e.Handled = True
        End If
        MyBase.OnKeyDown(e)
    End Sub

End Class
