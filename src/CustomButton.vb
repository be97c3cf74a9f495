' A Button that must pass license validation when constructed and shows the wait cursor while its
' click runs. The license obtained in the constructor is kept until the Disposed handler releases
' it.
Imports System.ComponentModel.Design
Imports System.ComponentModel

<ToolboxBitmap(GetType(CustomButton), "Bitmap.CustomButton.bmp")> _
<LicenseProviderAttribute(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomButton
    Inherits Button
    Private _license As License = Nothing

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        _license = LicenseManager.Validate(GetType(CustomButton), Me)
    End Sub

    Private Sub CustomButton_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If Not (_license Is Nothing) Then
            _license.Dispose()
            _license = Nothing
        End If
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Try
            MyBase.OnClick(e)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

End Class
