''' <summary>
''' Asserts that constructing each of the nine library controls throws LicenseException, because the
''' LicenseProvider shown grants no license.
''' </summary>
Public Class LicenseTests

    <Fact>
    Public Sub EveryControlIsRefusedWithoutLicense()
        Dim makers As Func(Of Control)() = {
            Function() New CustomButton(), Function() New CustomCheckBox(), Function() New CustomComboBox(),
            Function() New CustomDateTimePicker(), Function() New CustomNumericTextBox(), Function() New CustomNumericUpDown(),
            Function() New CustomRadioButton(), Function() New CustomTabControl(), Function() New CustomTextBox()}
        For Each make As Func(Of Control) In makers
            ' The constructor runs inside the lambda, so Assert.Throws catches its exception.
            Assert.Throws(Of LicenseException)(Sub() make())
        Next
    End Sub

End Class
