''' <summary>
''' Drives CalculatorExtended through its configuration string, its arguments dialog, group and cell
''' setters, saved value strings and list management, checking the lists it builds and the numbers
''' it returns. The constructor feeds both change events into Results and Prices, so tests can check
''' which values were raised and how often. Dialog tests reach the modal form through ShowDialog's
''' timer and find its controls by name.
''' </summary>
Public Class CalculatorExtendedTests
    Private ReadOnly Calculator As New CalculatorExtended
    Private ReadOnly Results As New List(Of Double)
    Private ReadOnly Prices As New List(Of Double)

    Public Sub New()
        ' Every raised value is kept in order; the index argument is ignored.
        AddHandler Calculator.CalculationResultChanged, Sub(v, i) Results.Add(v)
        AddHandler Calculator.DerivedPriceChanged, Sub(v, i) Prices.Add(v)
    End Sub

    Private Shared Function Names(ByVal List As ArrayList) As String
        Return String.Join(" ", List.Cast(Of Object).Select(Function(o) CStr(o.Name)))
    End Function

    Private Function GroupValues() As Double()
        Return Enumerable.Range(0, Calculator.GroupList.Count).Select(Function(i) Calculator.GroupValue(i)).ToArray()
    End Function

    ''' <summary>
    ''' Shows the arguments dialog and runs Action on it once it is on screen.
    ''' </summary>
    Private Sub ShowDialog(ByVal Action As Action(Of Form))
        ' DisplayCalculatorArguments returns only when the form closes, so the form is reached
        ' from this timer's ticks, each of which waits until a visible form exists.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.OfType(Of F_Calculator_Arguments).FirstOrDefault()
                               If f Is Nothing OrElse Not f.Visible Then Return
                               ' Stopping first keeps a later tick from running Action again while
                               ' the form is still open.
                               t.Stop()
                               Action(f)
                           End Sub
        t.Start()
        Calculator.DisplayCalculatorArguments()
        t.Dispose()
    End Sub

    Private Shared Function Find(ByVal f As Form, ByVal Name As String) As Control
        ' Searches nested controls; Single fails unless exactly one control has the name.
        Return f.Controls.Find(Name, True).Single()
    End Function

    <Fact>
    Public Sub ConfigureCalculator_BuildsGroupsCellsFormulasAndLayout()
        ' Entry types: 1 text box, 2 radio choices, 3 check box, 4 ranged formulas on a variable,
        ' 5 a plain formula; type 9 is dropped. Bounds 10|50 give the ranges 0-10, 10-50 and
        ' 50-Infinite.
        Calculator.ConfigureCalculator("Toll", 20, True, "1#Width#W;2#Small Large#Size#1#2;3#Express#Fast#0#5;9#skipped;4#W#10|50#W*1#W*2#W*3;5#W*Size")
        Assert.Equal("W Size Fast", Names(Calculator.GroupList))
        Assert.Equal("Price Quantity W Size Fast", Names(Calculator.CalcCellList))
        Assert.Equal({"W W*1 0 10", "W W*2 10 50", "W W*3 50 Infinite", " W*Size 0 Infinite"},
                     Calculator.FormulaList.Cast(Of CalcFormula).Select(Function(f) f.CalcVarName & " " & f.Expression & " " & f.RangeBegin & " " & f.RangeEnd))
        ' Each group starts 4 below the last one's bottom: 10+32+4 = 46, 46+52+4 = 102.
        Assert.Equal({10, 46, 102}, Calculator.GroupList.Cast(Of CalcGroup).Select(Function(g) g.ControlTop))
        Assert.Equal({32, 52, 32}, Calculator.GroupList.Cast(Of CalcGroup).Select(Function(g) g.ControlHeight))
        Assert.Equal({"TextBox", "RadioBox", "CheckBox"}, Calculator.GroupList.Cast(Of CalcGroup).Select(Function(g) g.ControlType))
        Assert.Equal("Width", Calculator.GroupItem(0)(0).CaptionText)
        Assert.Equal({"Large", "2"}, {Calculator.GroupItem(1)(1).VarName, CStr(Calculator.GroupItem(1)(1).Value1)})
        Assert.Equal({0.0, 5.0}, {Calculator.GroupItem(2)(0).Value1, Calculator.GroupItem(2)(0).Value2})

        ' With True and no string the groups go and only Price*Quantity remains, so index 1
        ' returns Nothing.
        Calculator.ConfigureCalculator("Toll", 20, True)
        Assert.Equal(0, Calculator.GroupList.Count)
        Assert.Equal("Price Quantity", Names(Calculator.CalcCellList))
        Assert.Equal("Price*Quantity", Calculator(0).Expression)
        Assert.Null(Calculator(1))
    End Sub

    <Fact>
    Public Sub Dialog_OkCopiesEnteredValuesAndRecalculates()
        ' Price and Quantity are groups here as well as built-in cells, so four group values
        ' follow.
        Calculator.ConfigureCalculator("Toll", 20, True, "1#Price#Price;1#Quantity#Quantity;2#Small Large#Size#1#2;3#Express#Fast#0#5;5#Price*Quantity*Size+Fast")
        ShowDialog(Sub(f)
                       Assert.Equal("Toll", f.Text)
                       Find(f, "Price").Text = "2.5"
                       Find(f, "Quantity").Text = "4"
                       DirectCast(Find(f, "Large"), RadioButton).Checked = True
                       DirectCast(Find(f, "Fast"), CheckBox).Checked = True
                       ' OK gives Price 2.5, Quantity 4, Size 2 and Fast 5: 2.5*4*2+5 = 25, and
                       ' the derived price 25/4 = 6.25.
                       DirectCast(f.AcceptButton, Button).PerformClick()
                   End Sub)
        Assert.Equal({2.5, 4.0, 2.0, 5.0}, GroupValues())
        Assert.Equal(25.0, Results.Last())
        Assert.Equal(25.0, Calculator.Calculate())
        Assert.Equal(6.25, Calculator.DerivedPrice)
    End Sub

    <Fact>
    Public Sub Dialog_ShowsCurrentValuesAndClosingAppliesThem()
        Calculator.ConfigureCalculator("Toll", 20, True, "1#Price#Price;2#Small Large#Size#1#2;3#Express#Fast#0#5;5#Price*Size+Fast")
        Calculator.GroupValue(0) = 2.5
        Calculator.GroupValue(1) = 2
        Calculator.GroupValue(2) = 5
        ' Unlike the True call in the layout test, False with no string keeps the groups and
        ' values the dialog must show.
        Calculator.ConfigureCalculator("Again", 20, False)
        ShowDialog(Sub(f)
                       Assert.Equal("2.5", Find(f, "Price").Text)
                       Assert.False(DirectCast(Find(f, "Small"), RadioButton).Checked)
                       Assert.True(DirectCast(Find(f, "Large"), RadioButton).Checked)
                       Assert.True(DirectCast(Find(f, "Fast"), CheckBox).Checked)
                       Find(f, "Price").Text = "3"
                       DirectCast(Find(f, "Fast"), CheckBox).Checked = False
                       ' Closing without OK still applies the entries: 3*2+0 = 6.
                       f.Close()
                   End Sub)
        Assert.Equal({3.0, 2.0, 0.0}, GroupValues())
        Assert.Equal(6.0, Calculator.Calculate())
    End Sub

    <Fact>
    Public Sub GroupChange_PicksRangedFormulaAndRaisesResultAndDerivedPrice()
        Calculator.ConfigureCalculator("x", 20, True, "1#Area#Area;4#Area#10|50#Area*1#Area*2#Area*3")
        Calculator.CalcCellValue(0, "Quantity") = 4
        Results.Clear()
        ' 20 falls in 10-50, so Area*2 gives 40 and the price 40/4 = 10; repeating the same value
        ' raises nothing.
        Calculator.GroupValue(0) = 20
        Assert.Equal({40.0}, Results)
        Assert.Equal({10.0}, Prices)
        Assert.Equal(10.0, Calculator.DerivedPrice)
        Calculator.GroupValue(0) = 20
        Assert.Equal({40.0}, Results)
    End Sub

    <Fact>
    Public Sub RangedFormulas_IncludeLowerBoundAndKeepLastChoiceOutsideEveryRange()
        Calculator.ConfigureCalculator("x", 20, True, "4#Area#10|50#Area*1#Area*2#Area*3")
        ' Lower bounds count, so 10 uses Area*2 = 20; cell index 2 is Area too, as 50*3 = 150 in
        ' 50-Infinite shows.
        Calculator.CalcCellValue(0, "Area") = 10
        Assert.Equal(20.0, Calculator.Calculate())
        Calculator.CalcCellValue(2) = 50
        Assert.Equal(150.0, Calculator.Calculate())
        Calculator.CalcCellValue(0, "Area") = 9.5
        Assert.Equal(9.5, Calculator.Calculate())
        ' -1 lies in no range, so the last choice, Area*1, stays.
        Calculator.CalcCellValue(0, "Area") = -1
        Assert.Equal(-1.0, Calculator.Calculate())
        Calculator.CalcCellValue(0, "Price") = 3
        Assert.Equal(-1.0, Results.Last())
    End Sub

    <Fact>
    Public Sub DerivedPrice_IsWorkedOutWithoutResultListener()
        Dim c As New CalculatorExtended
        Dim p As New List(Of Double)
        AddHandler c.DerivedPriceChanged, Sub(v, i) p.Add(v)
        c.ConfigureCalculator("x", 20, True, "")
        ' Quantity is still 0, so no price is raised.
        c.CalcCellValue(0, "Price") = 2.5
        Assert.Empty(p)
        c.CalcCellValue(0, "Quantity") = 4
        Assert.Equal({2.5}, p)
        ' Result 5 over Quantity 2 is still 2.5, so nothing new is raised.
        c.CalcCellValue(0, "Quantity") = 2
        Assert.Equal({2.5}, p)
        Assert.Equal(2.5, c.DerivedPrice)
    End Sub

    <Fact>
    Public Sub Calculate_KeepsSignOfBracketedNegativeOperand()
        ' With A=1, B=3, C=2 both orders give -2*2 = -4, the bracket keeping its minus on either
        ' side.
        For Each sFormula As String In {"(A-B)*C", "C*(A-B)"}
            Calculator.ConfigureCalculator("x", 20, True, "1#A#A;1#B#B;1#C#C;5#" & sFormula)
            Calculator.CalcCellValue(0, "A") = 1
            Calculator.CalcCellValue(0, "B") = 3
            Calculator.CalcCellValue(0, "C") = 2
            Assert.Equal(-4.0, Results.Last())
            Assert.Equal(-4.0, Calculator.Calculate())
        Next
        Calculator.ConfigureCalculator("x", 20, True, "1#A#A;1#B#B;1#C#C;5#(A+B)*C")
        ' Values are read as name|value pairs ended by #: (1+2)*3 = 9.
        Calculator.ReadVariableValueFromString("A|1#B|2#C|3#")
        Assert.Equal(9.0, Calculator.Calculate())
    End Sub

    <Fact>
    Public Sub Calculate_WorksEqualOperatorsLeftToRightThroughNegativeSteps()
        ' With A=1, B=3, C=2, BA=4, equal-rank operators go left to right (3-1+2 = 4, 3/2*2 = 3)
        ' and BA is one name (1*3+4*3 = 15).
        For Each sCase As String In {"B-A+C=4", "B/C*C=3", "A-B-C=-4", "(A-B)-C=-4", "(A-B)*(C+A)=-6", "((A-B)-C)*C=-8", "A*B+BA*B=15"}
            Dim sFormula As String = sCase.Substring(0, sCase.IndexOf("="c))
            Calculator.ConfigureCalculator("x", 20, True, "1#A#A;1#B#B;1#C#C;1#BA#BA;5#" & sFormula)
            Calculator.ReadVariableValueFromString("A|1#B|3#C|2#BA|4#")
            Assert.Equal(sCase, sFormula & "=" & Calculator.Calculate())
        Next
    End Sub

    <Fact>
    Public Sub Calculate_CountsUnknownNameAsZero()
        ' Nobody matches no cell and counts as 0: 3/2+0 = 1.5.
        Calculator.ConfigureCalculator("x", 20, True, "5#Price/Quantity+Nobody")
        Calculator.CalcCellValue(0, "Price") = 3
        Calculator.CalcCellValue(0, "Quantity") = 2
        Assert.Equal(1.5, Calculator.Calculate())
    End Sub

    <Fact>
    Public Sub SaveAndRestore_GivesSameValuesAndResult()
        Const Config As String = "1#Price#Price;2#Small Large#Size#1#2;3#Express#Fast#0#5;5#Price*Size+Fast"
        Calculator.ConfigureCalculator("x", 20, True, Config)
        Calculator.GroupValue(0) = 2.5
        Calculator.GroupValue(1) = 2
        Calculator.GroupValue(2) = 5
        Dim sSaved As String = Calculator.AssembleVariableValueToString()
        ' Group values are saved in group order as name|value#.
        Assert.Equal("Price|2.5#Size|2#Fast|5#", sSaved)
        Dim other As New CalculatorExtended
        other.ConfigureCalculator("x", 20, True, Config)
        ' The unknown Nobody entry is skipped; restored values give 2.5*2+5 = 10.
        other.ReadVariableValueFromString(sSaved & "Nobody|7#")
        Assert.Equal(sSaved, other.AssembleVariableValueToString())
        Assert.Equal(10.0, other.Calculate())
    End Sub

    <Fact>
    Public Sub RemoveGroup_RemovesItsCellWhereverItStands()
        Calculator.ConfigureCalculator("x", 20, True, "1#A#A;1#B#B;1#C#C;5#(A-B)*C")
        ' A's cell goes from the middle of the list, after Price and Quantity.
        Calculator.RemoveGroup(0)
        Assert.Equal("B C", Names(Calculator.GroupList))
        Assert.Equal("Price Quantity B C", Names(Calculator.CalcCellList))
    End Sub

    <Fact>
    Public Sub Managing_AddsAndRemovesGroupsCellsAndFormulas()
        Dim g As New CalcGroup With {.Name = "Price", .Value = 3}
        Calculator.AddGroup(g)
        ' The second add of the same group is dropped, and the Price group shares the built-in
        ' Price cell.
        Calculator.AddGroup(g)
        Calculator.AddGroup(New CalcGroup With {.Name = "Size", .Value = 2})
        Assert.Equal("Price Size", Names(Calculator.GroupList))
        Assert.Equal("Price Quantity Size", Names(Calculator.CalcCellList))
        Assert.Equal({3.0, 2.0}, {Calculator.CalcCellValue(0, "Price"), Calculator.CalcCellValue(0, "Size")})
        ' A second Size cell is not added and the value stays 2; index 5 is past the three cells
        ' and changes nothing, index 1 drops Quantity.
        Calculator.AddCalcCell(New CalcVariable With {.Name = "Size", .Value = 9})
        Calculator.RemoveCalcCell(5)
        Calculator.RemoveCalcCell(1)
        Assert.Equal("Price Size", Names(Calculator.CalcCellList))
        Assert.Equal(2.0, Calculator.CalcCellValue(0, "Size"))

        Calculator.AddFormula(New CalcFormula With {.Expression = "Price*Size", .RangeBegin = "0", .RangeEnd = "Infinite"})
        Calculator.GroupValue(1) = 4
        ' Only the group change raises a result: 3*4 = 12.
        Assert.Equal({12.0}, Results)
        Calculator.RemoveFormula(1)
        Calculator.RemoveFormula(0)
        Assert.Equal(0, Calculator.FormulaList.Count)
        ' Removing the Price group also removes its cell.
        Calculator.RemoveGroup(0)
        Assert.Equal("Size", Names(Calculator.GroupList))
        Assert.Equal("Size", Names(Calculator.CalcCellList))
    End Sub
End Class
