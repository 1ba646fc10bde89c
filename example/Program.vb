''' <summary>
''' Configures a calculator from the configuration string given on the command line, shows its
''' arguments dialog and prints the events it raises and the results when the dialog closes.
''' </summary>
Module Program
    WithEvents Calculator As New CalculatorExtended

    Sub Main(ByVal args() As String)
        Calculator.ConfigureCalculator("Example", 20, True, If(args.Length > 0, args(0), ""))
        Calculator.DisplayCalculatorArguments()
        Console.WriteLine("Calculate: " & Calculator.Calculate())
        Console.WriteLine("DerivedPrice: " & Calculator.DerivedPrice)
        Console.WriteLine("Values: " & Calculator.AssembleVariableValueToString())
    End Sub

    Private Sub Calculator_CalculationResultChanged(ByVal NewValue As Double, ByVal CalculatorIndex As Integer) Handles Calculator.CalculationResultChanged
        Console.WriteLine("CalculationResultChanged: " & NewValue)
    End Sub

    Private Sub Calculator_DerivedPriceChanged(ByVal NewValue As Double, ByVal CalculatorIndex As Integer) Handles Calculator.DerivedPriceChanged
        Console.WriteLine("DerivedPriceChanged: " & NewValue)
    End Sub
End Module
