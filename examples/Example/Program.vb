''' <summary>
''' ライブラリのコントロールを呼び出し側のフォームに置く例です。
''' </summary>
Module Program

    ''' <summary>
    ''' Builds one form, adds three library controls to it, records their starting values, then
    ''' hands the form to the message loop.
    ''' </summary>
    Sub Main()
        Dim form As New Form With {.Text = "Renbeto.BrireTro"}

        ' Enter moves focus on, typing is limited by ZenKana's full-width katakana pattern, and
        ' text is capped at 20 bytes.
        Dim nameBox As New CustomTextBox With {.IsEnterToNextControl = True, .InputMode = InputModeType.ZenKana, .MaxByteLength = 20, .Location = New Point(12, 12)}
        Dim amountBox As New CustomNumericTextBox With {.IsEnterToNextControl = True, .IsThousandsSeparator = True, .DecimalPlaces = 2, .Location = New Point(12, 40)}
        Dim saveButton As New CustomButton With {.Text = "保存", .Location = New Point(12, 68)}
        form.Controls.AddRange(New Control() {nameBox, amountBox, saveButton})

        ' 画面の初期値を記録する
        For Each ctrl As IOriginalValueChanged In Tool.GetAllControls(form).OfType(Of IOriginalValueChanged)()
            ' Runs after the controls are added and before Run, so IsOriginalValueChanged later
            ' compares against these starting texts.
            ctrl.SetOriginalValue()
        Next

        Application.Run(form)
    End Sub

End Module
