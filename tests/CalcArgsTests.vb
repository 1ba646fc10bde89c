''' <summary>
''' Checks that Clone gives CalcArgs its own copy of each variable while keeping formula and type,
''' that the copy calculates alone (2*3 = 6), and that the variable list matches entries by their
''' fields, not by reference.
''' </summary>
Public Class CalcArgsTests
    <Fact>
    Public Sub Clone_CopiesVariablesAndFindingMatchesByFields()
        Dim e As New CalcArgs With {.FormulaExpression = "a*b", .FormulaType = FormulaType.RowFormula}
        e.CalcVariables.Add(New CalcVariable With {.Name = "a", .Value = 2, .ColumnPath = "c1"})
        e.CalcVariables.Add(New CalcVariable With {.Name = "b", .Value = 3, .ColumnPath = "c2"})
        Dim copy As CalcArgs = e.Clone()
        Assert.NotSame(e.CalcVariables(1), copy.CalcVariables(1))
        Assert.True(copy.CalcVariables.Contains(e.CalcVariables(1)))
        Assert.Equal(FormulaType.RowFormula, copy.FormulaType)
        Assert.True(New CalculatorNew().Calculate(copy))
        Assert.Equal(6.0, copy.Result)

        copy.CalcVariables(1).Value = 5
        Assert.Equal(3.0, e.CalcVariables(1).Value)
        ' The same lookup matched before; with Value now 5 against 3 the fields differ.
        Assert.False(copy.CalcVariables.Contains(e.CalcVariables(1)))
        Assert.Equal(1, e.CalcVariables.FindByColumnPath("c2"))
        Assert.Equal(-1, e.CalcVariables.FindByColumnPath("c3"))
    End Sub
End Class
