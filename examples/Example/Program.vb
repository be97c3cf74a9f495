''' <summary>
''' ライブラリのコントロールを呼び出し側のフォームに置く例です。
''' </summary>
Module Program

    Sub Main()
        Dim form As New Form With {.Text = "Renbeto.BrireTro"}

        Dim nameBox As New CustomTextBox With {.IsEnterToNextControl = True, .InputMode = InputModeType.ZenKana, .MaxByteLength = 20, .Location = New Point(12, 12)}
        Dim amountBox As New CustomNumericTextBox With {.IsEnterToNextControl = True, .IsThousandsSeparator = True, .DecimalPlaces = 2, .Location = New Point(12, 40)}
        Dim checkButton As New CustomButton With {.Text = "変更確認", .Location = New Point(12, 68)}
        form.Controls.AddRange(New Control() {nameBox, amountBox, checkButton})

        ' 画面の初期値を記録する
        For Each ctrl As IOriginalValueChanged In Tool.GetAllControls(form).OfType(Of IOriginalValueChanged)()
            ctrl.SetOriginalValue()
        Next

        AddHandler checkButton.Click,
            Sub() MessageBox.Show(If(Tool.GetAllControls(form).OfType(Of IOriginalValueChanged)().Any(Function(c) c.IsOriginalValueChanged), "変更あり", "変更なし"))

        Application.Run(form)
    End Sub

End Module
