' Adds a license check, an option to move focus with Enter, and a baseline of the Checked state
' for change detection. The baseline is a nullable Boolean that stays empty until SetOriginalValue
' stores the current Checked value. IsOriginalValueChanged compares the live state against that
' stored value.
Imports System.ComponentModel
Imports Renbeto.BrireTro.CustomInterface

''' <summary>
''' カスタムラジオボタンクラス
''' </summary>
<ToolboxBitmap(GetType(CustomRadioButton), "Bitmap.CustomRadioButton.bmp") _
 , LicenseProviderAttribute(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomRadioButton
    Implements IOriginalValueChanged, IEnterToNextControl

    Private _license As License = Nothing

    Public Sub New()
        InitializeComponent()

        ' Throws when no valid license is granted; the license is held until the Disposed handler
        ' releases it and clears the field.
        Me._license = LicenseManager.Validate(GetType(CustomRadioButton), Me)

    End Sub

    Private Sub CustomRadioButton_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If Me._license IsNot Nothing Then
            Me._license.Dispose()
            Me._license = Nothing
        End If
    End Sub

#Region "変数"
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　初期値：False
    ''' </summary>
    <Category("カスタム")> _
    <DefaultValue(False)> _
    <Description("Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　初期値：False")> _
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

    Private _IsDisabledChangeColor As Boolean = False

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
            ' With no baseline stored the result is False; otherwise the current Checked value is
            ' compared with the stored one, e.g. a baseline of True and the button now unchecked
            ' gives True.
            If Me._OriginalValue.HasValue Then
                If Me.Checked.Equals(Me._OriginalValue) = False Then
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
    ReadOnly Property OriginalValue() As Boolean?
        Get
            Return Me._OriginalValue
        End Get
    End Property
    Private _OriginalValue As Boolean? = Nothing

#End Region

#Region "メソッド"

    ''' <summary>
    ''' コントロールの元の値にするために、現在の値（Text）を設定します。
    ''' </summary>
    Public Sub SetOriginalValue() Implements IOriginalValueChanged.SetOriginalValue
        ' Records the Checked state, not any text, so later toggling is measured against this
        ' moment.
        Me._OriginalValue = Me.Checked
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        'Enterで次のコントロールへ移動
        If e.KeyCode = Keys.Enter AndAlso _IsEnterToNextControl = True Then
            ' Shift+Enter moves backward through tab order, any other Enter forward; unlike the
            ' up-down control, the base handler still runs afterwards.
            Dim forward As Boolean = Not (e.Modifiers = Keys.Shift)
            Me.FindForm.SelectNextControl(Me, forward, True, True, True)
            e.Handled = True
        End If

        MyBase.OnKeyDown(e)
    End Sub

#End Region

End Class
