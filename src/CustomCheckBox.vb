' A CheckBox with license validation at construction, optional focus movement on Enter, and change
' tracking against a snapshot. SetOriginalValue records the current Checked state, and
' IsOriginalValueChanged compares against it. Until the first snapshot, IsOriginalValueChanged
' reports False. The license is released when the control is disposed.
Imports System.ComponentModel

<ToolboxBitmap(GetType(CustomCheckBox), "Bitmap.CustomCheckBox.bmp")> _
<System.ComponentModel.LicenseProvider(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomCheckBox
    Inherits System.Windows.Forms.CheckBox
    Implements CustomInterface.IEnterToNextControl, CustomInterface.IOriginalValueChanged
    Private _license As System.ComponentModel.License = Nothing
    Public Sub New()
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _license = System.ComponentModel.LicenseManager.Validate(GetType(CustomCheckBox), Me)

    End Sub
    Private Sub CustomCheckBox_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If Not _license Is Nothing Then
            _license.Dispose()
            _license = Nothing
        End If
    End Sub

    Private _IsEnterToNextControl As Boolean = False

    <Category("カスタム")> _
    <Browsable(True)> _
    <Description("Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　初期値：False")> _
    <DefaultValue(False)> _
    Public Property IsEnterToNextControl() As Boolean Implements CustomInterface.IEnterToNextControl.IsEnterToNextControl
        Get
            Return _IsEnterToNextControl
        End Get
        Set(ByVal value As Boolean)
            _IsEnterToNextControl = value
        End Set
    End Property

    Private _OriginalValue As Nullable(Of Boolean) = Nothing

    <Browsable(False)> _
    Public ReadOnly Property IsOriginalValueChanged() As Boolean Implements CustomInterface.IOriginalValueChanged.IsOriginalValueChanged
        Get
            Dim Result As Boolean = False

            If _OriginalValue.HasValue Then '初期値が設定されている場合
                ' Boolean.Equals(Object) receives the boxed Nullable, which boxes as its Boolean
                ' value, so Checked True against a stored False gives True here.
                If Me.Checked.Equals(_OriginalValue) = False Then Result = True
            End If
            Return Result
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property OriginalValue() As Nullable(Of Boolean)
        Get
            Return _OriginalValue
        End Get
    End Property

    Public Sub SetOriginalValue() Implements CustomInterface.IOriginalValueChanged.SetOriginalValue
        _OriginalValue = Me.Checked
    End Sub

    Protected Overrides Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso _IsEnterToNextControl Then
            ' Only Shift on its own reverses direction: Shift+Enter goes to the previous control,
            ' while Ctrl+Shift+Enter still goes forward. SelectNextControl is told to honour
            ' TabStop, search nested containers and wrap at the end of the tab order.
            Dim forward As Boolean = Not (e.Modifiers = Keys.Shift)
            Me.FindForm().SelectNextControl(Me, forward, True, True, True)
            e.Handled = True
        End If
        ' The base call still runs, so KeyDown subscribers see Enter with Handled already True.
        MyBase.OnKeyDown(e)
    End Sub
End Class
