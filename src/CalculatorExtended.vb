' Turns a semicolon-separated configuration string into input groups and formulas, builds a
' Windows Forms dialog for editing the group values, and evaluates the chosen formula by rewriting
' its text. Each group has a calculation variable of the same name. Setting GroupValue raises
' GroupValueChanged, whose handler sets CalcCellValue. That raises CalcCellValueChanged, whose
' handler picks a formula by range, calls Calculate and raises CalculationResultChanged and
' DerivedPriceChanged. Calculate and GetBasicFormula share sCalculateString and iBasicFormulaPos,
' and Calculate starts from sOriginalFormula, which only the cell-change handler sets. Formulas
' exist only after ConfigureCalculator runs with bEnforceCreateNew, whose Initialize call also
' clears all three lists and re-adds Price and Quantity.
Option Explicit On
Public Class CalculatorExtended

#Region "Class End"

#Region " Private variables"
    ''' <summary>
    ''' Raised by the cell-change handler with the result divided by Quantity, and only when that
    ''' quotient differs from the stored derived price; CalculatorIndex tells listeners which
    ''' calculator sent it.
    ''' </summary>
    Public Event DerivedPriceChanged(ByVal NewValue As Double, ByVal CalculatorIndex As Integer)
    ''' <summary>
    ''' Raised on every recalculation that a changed cell value triggers, even when the result
    ''' itself is the same as before.
    ''' </summary>
    Public Event CalculationResultChanged(ByVal NewValue As Double, ByVal CalculatorIndex As Integer)
    ''' <summary>
    ''' Raised by the GroupValue setter only when the value really changes; its handler copies the
    ''' value into the variable of the same name, which is the first link of the recalculation
    ''' chain.
    ''' </summary>
    Private Event GroupValueChanged(ByVal GroupVar As CalcGroup, ByVal NewValue As Double)
    ''' <summary>
    ''' Raised by the CalcCellValue setter only on a real change; its handler selects the formula
    ''' and recalculates.
    ''' </summary>
    Private Event CalcCellValueChanged(ByVal CalcVar As CalcVariable, ByVal NewValue As Double)
    ''' <summary>
    ''' Set by the caller and only handed back through the public events, so listeners can tell
    ''' calculators apart.
    ''' </summary>
    Private iCalculatorIndex As Integer
#End Region

#Region "Class Leading"

    Public Property CalculatorIndex() As Integer
        Get
            Return iCalculatorIndex
        End Get
        Set(ByVal Value As Integer)
            iCalculatorIndex = Value
        End Set
    End Property

#Region " Module-level constants "
    ''' <summary>
    ''' Separator between configuration entries; each entry then starts with one of the
    ''' two-character type prefixes below.
    ''' </summary>
    Private Const sSemicolon As String = ";"
    ''' <summary>
    ''' Entry '5#expr': one formula for every value, from 0 to Infinite.
    ''' </summary>
    Private Const sFormulaSymbol As String = "5#"
    ''' <summary>
    ''' Entry '1#caption#name': one text box whose typed number becomes the group value.
    ''' </summary>
    Private Const sTextBoxSymbol As String = "1#"
    ''' <summary>
    ''' Entry '3#caption#name#unchecked#checked': one check box whose state picks one of two values.
    ''' </summary>
    Private Const sCheckBoxSymbol As String = "3#"
    ''' <summary>
    ''' Entry '2#cap1 cap2#name#v1#v2': radio buttons, captions separated by spaces and one value
    ''' per caption.
    ''' </summary>
    Private Const sRadioBoxSymbol As String = "2#"
    ''' <summary>
    ''' Entry '4#name#b1|b2#e0#e1#e2': formulas chosen by the value of the named variable, one more
    ''' formula than bounds.
    ''' </summary>
    Private Const sCompoundFormulaSymbol As String = "4#"
    ''' <summary>
    ''' Top margin of the first group box, also reused as the left margin and the inner offset of
    ''' controls inside a group box.
    ''' </summary>
    Private Const CONTROL_TOP As Integer = 10
    Private Const CONTROL_CHECKBOX As String = "CheckBox"
    Private Const CONTROL_TEXTBOX As String = "TextBox"
    ''' <summary>
    ''' Sentinel RangeEnd meaning no upper limit; Val of it is 0, so range tests check for it by
    ''' name.
    ''' </summary>
    Private Const NUMBER_INFINITE As String = "Infinite"
    Private Const CONTROL_RADIOBOX As String = "RadioBox"
    ''' <summary>
    ''' Name of the built-in variable that the result is divided by to give the derived price;
    ''' Initialize creates it together with Price.
    ''' </summary>
    Private Const CALCITEM_QUANTITY As String = "Quantity"
    Private Const CALCITEM_PRICE As String = "Price"
#End Region

#Region " Dynamic-level Constants "
    ''' <summary>
    ''' Bold font given to each group box in the arguments dialog; child controls inherit it unless
    ''' they set their own.
    ''' </summary>
    Dim fControl As New Font("宋体", 11, FontStyle.Bold)
#End Region

#Region "Class Variables"
    ''' <summary>
    ''' Result divided by Quantity as of the last recalculation with a nonzero Quantity; 0 until
    ''' then.
    ''' </summary>
    Public ReadOnly Property DerivedPrice() As Double
        Get
            Return dblDerivedPrice
        End Get
    End Property

#Region " Class level Variable Collections"
    ''' <summary>
    ''' Holds CalcGroup items in configuration order, which is also the top-to-bottom order of the
    ''' dialog.
    ''' </summary>
    Private GroupVariableList As ArrayList
    ''' <summary>
    ''' The setter swaps the list without touching CalcCellList, so groups placed here get no
    ''' variable of their own, unlike through AddGroup.
    ''' </summary>
    Public Property GroupList() As ArrayList
        Set(ByVal Value As ArrayList)
            GroupVariableList = Value
        End Set
        Get
            Return GroupVariableList
        End Get
    End Property

    ''' <summary>
    ''' Holds CalcVariable items with unique names, kept unique by AddCalcCell; formulas use these
    ''' names as operands.
    ''' </summary>
    Private CalcVariableList As ArrayList
    Public Property CalcCellList() As ArrayList
        Set(ByVal Value As ArrayList)
            CalcVariableList = Value
        End Set
        Get
            Return CalcVariableList
        End Get
    End Property

    ''' <summary>
    ''' Holds CalcFormula items; the cell-change handler picks one of them by CalcVarName and range.
    ''' </summary>
    Private FormulaVariableList As ArrayList
    Public Property FormulaList() As ArrayList
        Set(ByVal Value As ArrayList)
            FormulaVariableList = Value
        End Set
        Get
            Return FormulaVariableList
        End Get
    End Property
#End Region
#End Region

#Region "Class Procedure: Formula"
    ''' <summary>
    ''' No duplicate check, so compound and plain formula entries are simply appended in order.
    ''' </summary>
    Public Sub AddFormula(ByVal cFormulaVar As CalcFormula)
        FormulaVariableList.Add(cFormulaVar)
    End Sub

    ''' <summary>
    ''' Out-of-range indexes are ignored rather than raising an error.
    ''' </summary>
    Public Sub RemoveFormula(ByVal Index As Integer)
        If Index >= 0 And Index < FormulaVariableList.Count Then
            FormulaVariableList.RemoveAt(Index)
        End If
    End Sub

    ''' <summary>
    ''' Default property: calc(i) returns formula i, or Nothing when i is out of range.
    ''' </summary>
    Default Public ReadOnly Property FormulaItem(ByVal Index As Integer) As CalcFormula
        Get
            If Index >= 0 And Index < FormulaVariableList.Count Then
                Return CType(FormulaVariableList.Item(Index), CalcFormula)
            End If
        End Get
    End Property
#End Region

#Region "Class Procedures: Group"
    ''' <summary>
    ''' Adding the same instance twice is ignored; the test is by reference, so two distinct groups
    ''' with the same name are both kept.
    ''' </summary>
    Public Sub AddGroup(ByVal cGroupVar As CalcGroup)
        Dim i As Integer
        For i = 0 To GroupList.Count - 1
            If GroupItem(i) Is cGroupVar Then
                Exit Sub
            End If
        Next
        ' The handler is registered once, however many groups are added.
        RemoveHandler GroupValueChanged, AddressOf EventHandler_GroupValueChanged
        AddHandler GroupValueChanged, AddressOf EventHandler_GroupValueChanged
        GroupVariableList.Add(cGroupVar)
        ' Gives the group its variable: an existing variable with that name, such as the built-in
        ' Price, takes the group's value; otherwise a new variable is created.
        For i = 0 To CalcCellList.Count - 1
            If CalcCellItem(i).Name = cGroupVar.Name Then
                CalcCellItem(i).Value = cGroupVar.Value
                Exit Sub
            End If
        Next
        Dim cCalc As New CalcVariable
        cCalc.Name = cGroupVar.Name
        cCalc.Value = cGroupVar.Value
        AddCalcCell(cCalc)
    End Sub

    ''' <summary>
    ''' Removes the variable of the same name first, then the group itself.
    ''' </summary>
    Public Sub RemoveGroup(ByVal Index As Integer)
        Dim i As Integer
        For i = 0 To CalcCellList.Count - 1
            If CalcCellItem(i).Name = GroupItem(Index).Name Then
                RemoveCalcCell(i)
                Exit For
            End If
        Next
        If Index >= 0 And Index < GroupVariableList.Count Then
            GroupVariableList.RemoveAt(Index)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for an out-of-range index.
    ''' </summary>
    Public ReadOnly Property GroupItem(ByVal Index As Integer) As CalcGroup
        Get
            If Index >= 0 And Index < GroupVariableList.Count Then
                Return CType(GroupVariableList.Item(Index), CalcGroup)
            End If
        End Get
    End Property

    Public Property GroupValue(ByVal Index As Integer) As Double
        Get
            If Index >= 0 And Index < GroupVariableList.Count Then
                Return CType(GroupVariableList.Item(Index), CalcGroup).Value
            End If
        End Get
        Set(ByVal Value As Double)
            ' The old value is read before writing so the event fires only on a real change;
            ' re-applying the same dialog values then causes no recalculation.
            Dim dTemp As Double
            dTemp = GroupValue(Index)
            If Index >= 0 And Index < GroupVariableList.Count Then
                CType(GroupVariableList.Item(Index), CalcGroup).Value = Value
            End If
            If dTemp <> Value Then
                RaiseEvent GroupValueChanged(GroupItem(Index), Value)
            End If
        End Set
    End Property
#End Region

#Region "Class Procedure: CalcVariable"
    ''' <summary>
    ''' The first variable with a given name wins and later ones are dropped silently, which is why
    ''' AddGroup updates an existing variable instead of adding one.
    ''' </summary>
    Public Sub AddCalcCell(ByVal cCalcVariable As CalcVariable)
        Dim i As Integer
        For i = 0 To CalcCellList.Count - 1
            If CalcCellItem(i).Name = cCalcVariable.Name Then
                Exit Sub
            End If
        Next
        CalcVariableList.Add(cCalcVariable)
        ' The handler is registered once, so one change raises the result event once.
        RemoveHandler CalcCellValueChanged, AddressOf EventHandler_CalcCellValueChanged
        AddHandler CalcCellValueChanged, AddressOf EventHandler_CalcCellValueChanged
    End Sub
    ''' <summary>
    ''' Formulas and groups that name the removed variable stay; such an operand then evaluates to 0
    ''' in PerformBasicFormulaCalculation.
    ''' </summary>
    Public Sub RemoveCalcCell(ByVal Index As Integer)
        If Index >= 0 And Index < CalcVariableList.Count Then
            CalcVariableList.RemoveAt(Index)
        End If
    End Sub
    Public ReadOnly Property CalcCellItem(ByVal Index As Integer) As CalcVariable
        Get
            If Index >= 0 And Index < CalcVariableList.Count Then
                Return CType(CalcVariableList.Item(Index), CalcVariable)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A non-empty CalcVarName takes precedence over Index, and an empty string counts as no name,
    ''' as VB compares it equal to Nothing. An unknown name reads as 0, and writing to it does
    ''' nothing.
    ''' </summary>
    Public Property CalcCellValue(Optional ByVal Index As Integer = 0, Optional ByVal CalcVarName As String = Nothing) As Double
        Get
            If CalcVarName <> Nothing Then
                For Each Calc As CalcVariable In CalcCellList
                    If Calc.Name = CalcVarName Then
                        Return Calc.Value
                    End If
                Next
            Else
                If Index >= 0 And Index < CalcCellList.Count Then
                    Return CType(CalcVariableList.Item(Index), CalcVariable).Value
                End If
            End If
        End Get
        Set(ByVal Value As Double)
            Dim c As CalcVariable
            Dim dblOldValue As Double
            If CalcVarName <> Nothing Then
                For Each c In CalcCellList
                    If c.Name = CalcVarName Then
                        dblOldValue = c.Value
                        c.Value = Value
                        If dblOldValue <> Value Then
                            RaiseEvent CalcCellValueChanged(c, Value)
                        End If
                        Exit Property
                    End If
                Next
            Else
                ' The old value comes from the getter, which gives 0 for a bad index; the write
                ' and the event happen only for a valid index.
                dblOldValue = CalcCellValue(Index)
                If Index >= 0 And Index < CalcVariableList.Count Then
                    CType(CalcVariableList.Item(Index), CalcVariable).Value = Value
                    If dblOldValue <> Value Then
                        RaiseEvent CalcCellValueChanged(CType(CalcVariableList.Item(Index), CalcVariable), Value)
                    End If
                End If
            End If
        End Set
    End Property
#End Region

#Region "Class Procedure: Configuration"
    ''' <summary>
    ''' Parses '1#caption#name': the text between the first two '#' is the caption and the rest is
    ''' the variable name, which also names the group. Example '1#Area#A' gives caption Area and
    ''' variable A.
    ''' </summary>
    Private Sub AddTextControl(ByRef GroupVar As CalcGroup, ByVal sTobeDecomposed As String)
        Dim cControl As New CalcControl
        Dim iLocation As Integer
        Dim iNextLocation As Integer
        iLocation = InStr(sTobeDecomposed, "#", CompareMethod.Text)
        iNextLocation = InStr(iLocation + 1, sTobeDecomposed, "#", CompareMethod.Text)
        cControl.CaptionText = Mid(sTobeDecomposed, iLocation + 1, iNextLocation - iLocation - 1)
        cControl.VarName = Mid(sTobeDecomposed, iNextLocation + 1)
        GroupVar.Name = cControl.VarName
        cControl.ControlType = CONTROL_TEXTBOX
        cControl.Value1 = 1
        GroupVar.AddControl(cControl)
    End Sub

    ''' <summary>
    ''' Parses '2#Small Large#Size#1#2' into group Size with two controls, Small valued 1 and Large
    ''' valued 2; the i-th caption pairs with the i-th value and also serves as that control's
    ''' VarName.
    ''' </summary>
    Private Sub AddRadioControl(ByRef GroupVar As CalcGroup, ByVal sTobeDecomposed As String)
        Dim iLocation As Integer
        Dim iNextLocation As Integer
        iLocation = InStr(sTobeDecomposed, "#", CompareMethod.Text)
        iNextLocation = InStr(iLocation + 1, sTobeDecomposed, "#", CompareMethod.Text)
        Dim sTemp As String = Trim(Mid(sTobeDecomposed, iLocation + 1, iNextLocation - iLocation - 1))
        Dim sValue As String
        Dim sVarName As String
        ' Captions are split on single spaces, so a caption cannot contain a space, and there must
        ' be at least as many values as captions.
        Dim sCaption() As String = sTemp.Split(" "c)
        sValue = Mid(sTobeDecomposed, iNextLocation + 1)
        iLocation = InStr(sValue, "#", CompareMethod.Text)
        sVarName = Mid(sValue, 1, iLocation - 1)
        GroupVar.Name = sVarName
        Dim Sections As String = Mid(sValue, iLocation + 1)
        Dim ControlValues() As String = Sections.Split("#"c)
        Dim cTempControl As CalcControl
        Dim i As Integer
        For i = 0 To sCaption.Length - 1
            cTempControl = New CalcControl
            cTempControl.VarName = sCaption(i)
            cTempControl.Value1 = CType(ControlValues(i), Double)
            cTempControl.CaptionText = sCaption(i)
            GroupVar.AddControl(cTempControl)
        Next
    End Sub


    ''' <summary>
    ''' Parses '3#caption#name#v1#v2': Value1 is used when unchecked and Value2 when checked, both
    ''' by the OK handler and when the dialog sets the box's initial state.
    ''' </summary>
    Private Sub AddCheckControl(ByRef GroupVar As CalcGroup, ByVal sTobeDecomposed As String)
        sTobeDecomposed = Mid(sTobeDecomposed, 3)
        Dim sTemp() As String = sTobeDecomposed.Split("#"c)
        Dim cTempControl As New CalcControl
        cTempControl.CaptionText = sTemp(0)
        cTempControl.VarName = sTemp(1)
        cTempControl.Value1 = CType(sTemp(2), Double)
        cTempControl.Value2 = CType(sTemp(3), Double)
        cTempControl.ControlType = CONTROL_CHECKBOX
        GroupVar.AddControl(cTempControl)
        GroupVar.Name = cTempControl.VarName
    End Sub
    ''' <summary>
    ''' Parses '4#name#b1|b2#e0#e1#e2'. It first makes sure a variable called name exists, then
    ''' appends one formula per range. With bounds 10|20 it makes e0 for [0,10), e1 for [10,20) and
    ''' e2 for [20,Infinite), all keyed to name so the cell-change handler picks one by that
    ''' variable's value.
    ''' </summary>
    Private Function GetCompoundFormula(ByVal sCompoundFormula As String) As String
        Dim iLocation As Integer
        Dim cCalcVar As CalcVariable
        Dim cFormula As CalcFormula
        Dim i As Integer

        sCompoundFormula = Mid(sCompoundFormula, 3)
        iLocation = InStr(sCompoundFormula, "#", CompareMethod.Text)
        cCalcVar = New CalcVariable
        cCalcVar.Name = Left(sCompoundFormula, iLocation - 1)
        AddCalcCell(cCalcVar)
        sCompoundFormula = Mid(sCompoundFormula, iLocation + 1)

        iLocation = InStr(sCompoundFormula, "#", CompareMethod.Text)
        Dim sBound As String = Mid(sCompoundFormula, 1, iLocation - 1)
        Dim bounds() As String = sBound.Split("|"c)
        ' What is left holds only the expressions; each is taken up to the next '#', and the last
        ' one takes the rest.
        sCompoundFormula = Mid(sCompoundFormula, iLocation + 1)

        ' Runs bounds.Length + 1 times, as the upper limit is inclusive: one formula more than
        ' there are bounds.
        For i = 0 To bounds.Length
            cFormula = New CalcFormula
            cFormula.CalcVarName = cCalcVar.Name
            If i = bounds.Length Then
                cFormula.Expression = sCompoundFormula
            Else
                iLocation = InStr(sCompoundFormula, "#", CompareMethod.Text)
                cFormula.Expression = Left(sCompoundFormula, iLocation - 1)
            End If
            If i = 0 Then
                cFormula.RangeBegin = "0"
            Else
                cFormula.RangeBegin = bounds(i - 1)
            End If
            If i = bounds.Length Then
                cFormula.RangeEnd = NUMBER_INFINITE
            Else
                cFormula.RangeEnd = bounds(i)
            End If
            AddFormula(cFormula)
            ' Drops the expression just used; after the last pass the leftover text is no longer
            ' read.
            sCompoundFormula = Mid(sCompoundFormula, iLocation + 1)
        Next
    End Function

    ''' <summary>
    ''' Does nothing until ConfigureCalculator has built the dialog, which happens only when there
    ''' is at least one group.
    ''' </summary>
    Public Sub DisplayCalculatorArguments()
        If Not frmArguments Is Nothing Then
            frmArguments.ShowDialog()
        End If
    End Sub


    ''' <summary>
    ''' Copies the group's value into each variable of the same name; that raises
    ''' CalcCellValueChanged whenever the variable's value differs.
    ''' </summary>
    Private Sub EventHandler_GroupValueChanged(ByVal GroupVar As CalcGroup, ByVal NewValue As Double)
        Dim i As Integer
        For i = 0 To CalcCellList.Count - 1
            If CalcCellItem(i).Name = GroupVar.Name Then
                CalcCellValue(i) = GroupVar.Value
            End If
        Next
    End Sub
    ''' <summary>
    ''' With a single formula, that formula is used whatever changed. Otherwise the first formula
    ''' keyed to the changed variable whose range holds the new value is chosen; for example, value
    ''' 15 with bounds 10|20 picks the [10,20) formula. If none matches, the previous choice stays.
    ''' </summary>
    Private Sub EventHandler_CalcCellValueChanged(ByVal CalcVar As CalcVariable, ByVal NewValue As Double)
        Dim i As Integer
        If FormulaList.Count = 1 Then
            sOriginalFormula = Me.FormulaItem(0).Expression
        Else
            For i = 0 To FormulaList.Count - 1
                If Me.FormulaItem(i).CalcVarName = CalcVar.Name Then
                    ' RangeBegin is inclusive and RangeEnd exclusive; the open end is matched by
                    ' its name, as Val of it is 0.
                    If NewValue >= Val(Me.FormulaItem(i).RangeBegin) And (NewValue < Val(Me.FormulaItem(i).RangeEnd) Or Me.FormulaItem(i).RangeEnd = NUMBER_INFINITE) Then
                        sOriginalFormula = Me.FormulaItem(i).Expression
                        Exit For
                    End If
                End If
            Next
        End If
        ' The result is calculated whether or not the event has a listener, as the derived
        ' price needs it.
        Dim dblResult As Double = Calculate()
        RaiseEvent CalculationResultChanged(dblResult, Me.CalculatorIndex)
        ' The derived price is the result divided by Quantity, e.g. 50 / 5 = 10. It is skipped
        ' when Quantity is 0 and raised only when the quotient changes.
        If CalcCellValue(0, CALCITEM_QUANTITY) <> 0 Then
            If dblResult / CalcCellValue(0, CALCITEM_QUANTITY) <> dblDerivedPrice Then
                dblDerivedPrice = dblResult / CalcCellValue(0, CALCITEM_QUANTITY)
                RaiseEvent DerivedPriceChanged(dblDerivedPrice, Me.CalculatorIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads 'name|value#name|value#', the format AssembleVariableValueToString writes. Each pair
    ''' goes through GroupValue, so each changed value triggers its own recalculation. Names with no
    ''' group, and blank entries such as the one after the trailing '#', are skipped.
    ''' </summary>
    Public Sub ReadVariableValueFromString(ByVal sVariableValueString As String)
        If Len(sVariableValueString) = 0 Then
            Exit Sub
        End If
        Dim Variables() As String = sVariableValueString.Split("#"c)
        Dim i As Integer
        Dim iLocation As Long
        Dim sVariableName As String
        Dim dblVariableValue As Double
        Dim j As Integer
        For i = 0 To Variables.Length - 1
            If Len(Trim(Variables(i))) > 0 Then
                iLocation = InStr(Variables(i), "|", CompareMethod.Text)
                sVariableName = Left(Variables(i), iLocation - 1)
                ' CType parses the text with the current culture, the same culture CStr uses when
                ' AssembleVariableValueToString writes it.
                dblVariableValue = CType(Mid(Variables(i), iLocation + 1), Double)
                For j = 0 To GroupList.Count - 1
                    If GroupItem(j).Name = sVariableName Then
                        GroupValue(j) = dblVariableValue
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes each group as name|value# in group order, e.g. 'Area|12.5#Size|2#'; with no groups
    ''' the result is Nothing, since the string is never assigned.
    ''' </summary>
    Public Function AssembleVariableValueToString() As String
        Dim i As Integer
        Dim sValueString As String
        For i = 0 To GroupList.Count - 1
            sValueString = sValueString + GroupItem(i).Name + "|"
            sValueString = sValueString + CStr(GroupValue(i)) + "#"
        Next
        Return sValueString
    End Function
    ''' <summary>
    ''' Clears everything through Initialize, then builds groups and formulas from the entries in
    ''' order; an empty string gives the single formula Price*Quantity. Entries with an unknown
    ''' prefix are ignored.
    ''' </summary>
    Private Sub ConfigureCalculatorFormula(ByVal sConfiguration As String, ByVal ControlHeight As Integer)
        Dim cFormula As CalcFormula
        Dim i As Integer
        Dim cGroupVar As CalcGroup
        Initialize()
        If Len(Trim(sConfiguration)) = 0 Then
            cFormula = New CalcFormula
            cFormula.Expression = "Price*Quantity"
            cFormula.RangeBegin = "0"
            cFormula.RangeEnd = NUMBER_INFINITE
            AddFormula(cFormula)
        Else
            Dim sConfig() As String
            Dim j As Integer
            Dim TypeSymbol As String
            sConfig = sConfiguration.Split(CChar(sSemicolon))
            For j = 0 To sConfig.Length - 1
                ' Empty entries, such as the one after a trailing ';', are skipped.
                If sConfig(j) <> Nothing Then
                    TypeSymbol = Mid(sConfig(j), 1, 2)
                    Select Case TypeSymbol
                        Case sTextBoxSymbol
                            cGroupVar = New CalcGroup
                            cGroupVar.ControlType = CONTROL_TEXTBOX
                            AddTextControl(cGroupVar, sConfig(j))
                            AddGroup(cGroupVar)
                        Case sRadioBoxSymbol
                            cGroupVar = New CalcGroup
                            cGroupVar.ControlType = CONTROL_RADIOBOX
                            AddRadioControl(cGroupVar, sConfig(j))
                            AddGroup(cGroupVar)
                        Case sCheckBoxSymbol
                            cGroupVar = New CalcGroup
                            cGroupVar.ControlType = CONTROL_CHECKBOX
                            AddCheckControl(cGroupVar, sConfig(j))
                            AddGroup(cGroupVar)
                        Case sCompoundFormulaSymbol
                            GetCompoundFormula(sConfig(j))
                        Case sFormulaSymbol
                            cFormula = New CalcFormula
                            cFormula.Expression = Mid(sConfig(j), 3)
                            cFormula.RangeBegin = "0"
                            cFormula.RangeEnd = NUMBER_INFINITE
                            AddFormula(cFormula)
                    End Select
                End If
            Next
            ' Stacks the group boxes: each starts 4 pixels below the previous one and is (controls
            ' + 0.6) rows tall. With ControlHeight 20, a two-control group at top 10 is 52 high,
            ' so the next one starts at 66. Each top uses the previous group's newly set height,
            ' so this order matters.
            If GroupList.Count > 0 Then
                Dim pos As Integer = CONTROL_TOP
                For i = 0 To GroupList.Count - 1
                    If i > 0 Then pos = pos + (GroupItem(i - 1).ControlHeight + 4)
                    GroupItem(i).ControlTop = pos
                    GroupItem(i).ControlHeight = CInt((GroupItem(i).ControlList.Count + 0.6) * ControlHeight)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the configuration only when bEnforceCreateNew is set; otherwise it rebuilds the
    ''' dialog from the current groups. Any old dialog is disposed and a new one is made, with one
    ''' group box per group holding that group's controls.
    ''' </summary>
    Public Sub ConfigureCalculator(ByVal sTollItemName As String, ByVal ControlHeight As Integer, _
                        ByVal bEnforceCreateNew As Boolean, Optional ByVal sConfigurationString As String = Nothing)
        If bEnforceCreateNew Then
            ConfigureCalculatorFormula(sConfigurationString, ControlHeight)
        End If
        If GroupList.Count > 0 Then
            If Not frmArguments Is Nothing Then frmArguments.Dispose()
            frmArguments = New F_Calculator_Arguments
            frmArguments.Controls.Clear()
            frmArguments.Text = sTollItemName
            Dim gb As Windows.Forms.GroupBox
            Dim i As Integer, j As Integer
            Dim Label As Windows.Forms.Label
            Dim TextBox As Windows.Forms.TextBox
            Dim RadioBox As Windows.Forms.RadioButton
            Dim CheckBox As Windows.Forms.CheckBox
            Dim iTab As Integer
            For i = 0 To GroupList.Count - 1
                gb = New Windows.Forms.GroupBox
                gb.Font = fControl
                gb.TabIndex = iTab
                iTab = iTab + 1
                ' The group box spans the form width less 24 pixels, at the top computed during
                ' configuration.
                gb.SetBounds(CONTROL_TOP, GroupItem(i).ControlTop, frmArguments.Width - 24, GroupItem(i).ControlHeight)
                For j = 0 To GroupItem(i).ControlList.Count - 1
                    Select Case GroupItem(i).ControlType
                        Case CONTROL_TEXTBOX
                            Label = New Windows.Forms.Label
                            Label.TextAlign = ContentAlignment.MiddleCenter
                            Label.Text = GroupItem(i)(j).CaptionText
                            ' Centres the label vertically in row j: the row top plus half the
                            ' spare height, plus 2 pixels.
                            Label.SetBounds(CONTROL_TOP, CONTROL_TOP + j * ControlHeight + (ControlHeight - Label.Height) / 2 + 2, _
                                gb.Width / 2 - 20, Label.Height)
                            TextBox = New TextBox
                            TextBox.BorderStyle = BorderStyle.None
                            ' Tag, the group name, and Name, the control's VarName, together let
                            ' frmArgumentsbtnOK_Click find this control again; changing either
                            ' breaks that lookup.
                            TextBox.Tag = GroupItem(i).Name
                            TextBox.Name = GroupItem(i)(j).VarName
                            TextBox.Text = CType(GroupItem(i).Value, String)
                            TextBox.SetBounds(10 + gb.Width / 2, CONTROL_TOP + j * ControlHeight + (ControlHeight - TextBox.Height) / 2 + 2, _
                                gb.Width / 2 - 12, TextBox.Height)

                            TextBox.TabIndex = iTab
                            iTab = iTab + 1
                            gb.Controls.Add(Label)
                            gb.Controls.Add(TextBox)
                        Case CONTROL_RADIOBOX
                            RadioBox = New RadioButton
                            RadioBox.FlatStyle = FlatStyle.System
                            RadioBox.Tag = GroupItem(i).Name
                            RadioBox.Name = GroupItem(i)(j).VarName
                            RadioBox.Text = GroupItem(i)(j).CaptionText
                            RadioBox.SetBounds(CONTROL_TOP, CONTROL_TOP + j * ControlHeight, gb.Width - 20, RadioBox.Height)
                            RadioBox.TabIndex = iTab
                            iTab = iTab + 1
                            If GroupItem(i).Value = 0 And j = 0 Then
                                '数值没有被选中的情况下，选择第一个Control。
                                RadioBox.Checked = True
                            Else
                                ' Otherwise a button starts checked when its Value1 equals the
                                ' group value.
                                If GroupItem(i)(j).Value1 = GroupItem(i).Value Then
                                    RadioBox.Checked = True
                                End If
                            End If
                            gb.Controls.Add(RadioBox)
                        Case CONTROL_CHECKBOX
                            CheckBox = New CheckBox
                            CheckBox.FlatStyle = FlatStyle.System
                            CheckBox.Tag = GroupItem(i).Name
                            CheckBox.Name = GroupItem(i)(j).VarName
                            CheckBox.Text = GroupItem(i)(j).CaptionText
                            CheckBox.SetBounds(CONTROL_TOP, CONTROL_TOP + j * ControlHeight, gb.Width - 20, CheckBox.Height)
                            CheckBox.TabIndex = iTab
                            iTab = iTab + 1
                            ' A check box starts checked only when the group value equals its
                            ' checked value, Value2.
                            If GroupItem(i)(j).Value2 = GroupItem(i).Value Then CheckBox.Checked = True
                            gb.Controls.Add(CheckBox)
                    End Select
                Next
                frmArguments.Controls.Add(gb)
            Next
            Dim btnOK As New Windows.Forms.Button
            btnOK.Text = "确定(&S)"
            btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            btnOK.DialogResult = DialogResult.OK
            btnOK.FlatStyle = FlatStyle.System
            ' Fixed location; the Bottom and Right anchor keeps the button at that distance from
            ' the corner when the form height is changed below.
            btnOK.Location = New Point(188, 233)
            btnOK.Size = New Size(96, 25)
            btnOK.TabIndex = iTab
            ' The OK click and the form closing both run the same read-back, so closing the dialog
            ' in any way applies the entered values.
            AddHandler btnOK.Click, AddressOf frmArgumentsbtnOK_Click
            AddHandler frmArguments.Closing, AddressOf frmArguments_OnClosing
            frmArguments.Controls.Add(btnOK)
            frmArguments.AcceptButton = btnOK
            ' The form height fits the last group box plus 3.1 rows.
            frmArguments.Height = CInt(GroupItem(GroupList.Count - 1).ControlTop + GroupItem(GroupList.Count - 1).ControlHeight + 3.1 * ControlHeight)
        End If
    End Sub
    Public Sub frmArguments_OnClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        frmArgumentsbtnOK_Click(sender, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' For each control of each group, finds the form control with the same Name and with the group
    ''' name as Tag, then writes its value through GroupValue so that changes recalculate. Text box:
    ''' the typed number, also kept in Value1. Radio button: the checked button's Value1. Check box:
    ''' Value2 when checked, else Value1.
    ''' </summary>
    Public Sub frmArgumentsbtnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim c As Windows.Forms.Control
        Dim ctlContainer As Windows.Forms.Control
        Dim i As Integer, j As Integer
        Dim cTemp As CalcControl
        For i = 0 To GroupList.Count - 1
            For j = 0 To GroupItem(i).ControlList.Count - 1
                cTemp = GroupItem(i)(j)
                For Each ctlContainer In frmArguments.Controls
                    If TypeOf ctlContainer Is Windows.Forms.GroupBox Then
                        For Each c In ctlContainer.Controls
                            If c.Name = cTemp.VarName And c.Tag = GroupItem(i).Name Then
                                If TypeOf c Is Windows.Forms.TextBox Then
                                    ' Text that is not a number makes CType throw an
                                    ' InvalidCastException.
                                    GroupValue(i) = CType(DirectCast(c, TextBox).Text, Double)
                                    cTemp.Value1 = CType(DirectCast(c, TextBox).Text, Double)
                                ElseIf TypeOf c Is Windows.Forms.RadioButton Then
                                    If DirectCast(c, RadioButton).Checked Then
                                        GroupValue(i) = cTemp.Value1
                                    End If
                                ElseIf TypeOf c Is Windows.Forms.CheckBox Then
                                    If DirectCast(c, CheckBox).Checked Then
                                        GroupValue(i) = cTemp.Value2
                                    Else
                                        GroupValue(i) = cTemp.Value1
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Next
        frmArguments.Close()
    End Sub
#End Region

#Region " Calculation "
    ''' <summary>
    ''' Expression chosen by the cell-change handler; Calculate starts from it on each call.
    ''' </summary>
    Private sOriginalFormula As String
    ''' <summary>
    ''' Working copy that Calculate rewrites and GetBasicFormula searches.
    ''' </summary>
    Private sCalculateString As String
    ''' <summary>
    ''' Set by GetBasicFormula: the 1-based position in sCalculateString where the returned
    ''' sub-formula starts.
    ''' </summary>
    Private iBasicFormulaPos As Long
    Private dblDerivedPrice As Double
    ''' <summary>
    ''' Arguments dialog, recreated by ConfigureCalculator and Nothing until then.
    ''' </summary>
    Private frmArguments As F_Calculator_Arguments
    ''' <summary>
    ''' Evaluates the chosen expression by rewriting it as text until no binary operator is left:
    ''' each pass finds one basic "a op b", replaces it with its value, strips brackets around
    ''' positive numbers and turns "--" into "+". Example: "(A+B)*C" with A=1, B=2, C=3 becomes
    ''' "(3)*C", then "3*C", then "9". Only the found sub-formula is replaced, so "A*B" in
    ''' "A*B+AA*B" leaves "AA*B" whole. With no formulas it shows a message and returns 0.
    ''' </summary>
    Public Function Calculate() As Double
        ' With no formulas there is nothing to evaluate, so it shows an information message and
        ' returns 0.
        If FormulaList.Count = 0 Then
            MsgBox("计算公式不存在，请调用 <ConfigureCalculator> 配置计算器！", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim sFormula As String

        ' sCalculateString must be set before GetBasicFormula runs, as it reads this string and
        ' sets iBasicFormulaPos.
        sCalculateString = sOriginalFormula
        sFormula = GetBasicFormula()
        ' Nothing from GetBasicFormula means no binary operator is left.
        Do Until sFormula = Nothing
            ' Puts the value in place of the sub-formula. Example 'A*B+C' with A=2, B=3: the
            ' sub-formula is 'A*B' at 1, so '' & '6' & '+C' gives '6+C'.
            sCalculateString = Left(sCalculateString, iBasicFormulaPos - 1) & CStr(PrepareBasicFormulaCalculation(sFormula)) _
                & Mid(sCalculateString, iBasicFormulaPos + Len(sFormula))
            sCalculateString = RemoveBracket(sCalculateString)
            sCalculateString = ReplaceDualMinusWithSinglePlus(sCalculateString)
            sFormula = GetBasicFormula()
        Loop

        Return Val(sCalculateString)
    End Function

    ''' <summary>
    ''' Returns the next basic 'a op b' to evaluate and records where it starts in iBasicFormulaPos;
    ''' returns Nothing when none is left.
    ''' </summary>
    Private Function GetBasicFormula() As String
        Dim iMultiplicationCharLocation As Long
        Dim iDivisionCharLocation As Long
        Dim iAdditionCharLocation As Long
        Dim iSubtractionCharLocation As Long

        Dim i As Long
        Dim sFormula As String
        Dim iPreviousOperatorPos As Long
        Dim iNextOperatorPos As Long

        Dim iBracketLocation As Long
        Dim sTempString As String
        Dim iDepth As Integer

        ' The innermost bracket is taken first: the first ")" paired with its "(" before it. That
        ' bracket is worked on alone only if it still holds an operator past its first character.
        ' Otherwise it holds a signed number, such as "(-2)", and the next ")" is tried, stepping
        ' over such pairs inside it. With no bracket left the whole string is searched.
        iBracketLocation = InStr(sCalculateString, ")", CompareMethod.Text)
NextBracket:
        iDepth = 0
        If iBracketLocation > 0 Then
            ' Walks left from the ')' counting nested closing brackets, so the '(' met at depth 0
            ' is its partner.
            For i = iBracketLocation - 1 To 1 Step -1
                If Mid(sCalculateString, i, 1) = ")" Then iDepth = iDepth + 1
                If Mid(sCalculateString, i, 1) = "(" And iDepth > 0 Then
                    iDepth = iDepth - 1
                ElseIf Mid(sCalculateString, i, 1) = "(" Then
                    ' Example '(A+B)*C': ')' is at 5 and '(' at 1, so sTempString is 'A+B' and i
                    ' stays 1, which gives iBasicFormulaPos 2 and a spliced result of '(3)*C'.
                    sTempString = Mid(sCalculateString, i + 1, iBracketLocation - i - 1)
                    If InStr(sTempString, "*", CompareMethod.Text) > 1 Or InStr(sTempString, "/", CompareMethod.Text) > 1 _
                                Or InStr(sTempString, "+", CompareMethod.Text) > 1 Or InStr(2, sTempString, "-", CompareMethod.Text) > 1 Then
                        Exit For
                    Else
                        ' If no later ')' exists, InStr gives 0 and the jump falls through to the
                        ' whole-string search.
                        iBracketLocation = InStr(iBracketLocation + 1, sCalculateString, ")", CompareMethod.Text)
                        GoTo NextBracket
                    End If
                End If
            Next
        Else
            ' i is the offset of sTempString within sCalculateString: the '(' position when a
            ' bracket was chosen, 0 for the whole string.
            i = 0
            sTempString = sCalculateString
        End If
        ' "*" and "/" come first, the leftmost of them first, then "+" and "-" the same way, so
        ' A/B*C is (A/B)*C and A-B+C is (A-B)+C. A match at position 1, or a "-" after "(", is a
        ' sign, which is why each test is "> 1" and the "-" search skips them.
        iMultiplicationCharLocation = InStr(sTempString, "*", CompareMethod.Text)
        iDivisionCharLocation = InStr(sTempString, "/", CompareMethod.Text)
        If iMultiplicationCharLocation > 1 And (iDivisionCharLocation = 0 Or iMultiplicationCharLocation < iDivisionCharLocation) Then
            iPreviousOperatorPos = GetPreviousOperationPos(sTempString, iMultiplicationCharLocation)
            iNextOperatorPos = GetNextOperationPos(sTempString, iMultiplicationCharLocation)
            sFormula = Mid(sTempString, iPreviousOperatorPos + 1, iNextOperatorPos - iPreviousOperatorPos - 1)
        Else
            If iDivisionCharLocation > 1 Then
                iPreviousOperatorPos = GetPreviousOperationPos(sTempString, iDivisionCharLocation)
                iNextOperatorPos = GetNextOperationPos(sTempString, iDivisionCharLocation)
                sFormula = Mid(sTempString, iPreviousOperatorPos + 1, iNextOperatorPos - iPreviousOperatorPos - 1)
            Else
                iAdditionCharLocation = InStr(sTempString, "+", CompareMethod.Text)
                ' Replacing '(-' with '(~' keeps the length, so positions still match sTempString,
                ' while hiding signs inside brackets.
                iSubtractionCharLocation = InStr(2, Replace(sTempString, "(-", "(~"), "-", CompareMethod.Text)
                If iAdditionCharLocation > 1 And (iSubtractionCharLocation = 0 Or iAdditionCharLocation < iSubtractionCharLocation) Then
                    iPreviousOperatorPos = GetPreviousOperationPos(sTempString, iAdditionCharLocation)
                    iNextOperatorPos = GetNextOperationPos(sTempString, iAdditionCharLocation)
                    sFormula = Mid(sTempString, iPreviousOperatorPos + 1, iNextOperatorPos - iPreviousOperatorPos - 1)
                Else
                    If iSubtractionCharLocation > 1 Then
                        iPreviousOperatorPos = GetPreviousOperationPos(sTempString, iSubtractionCharLocation)
                        iNextOperatorPos = GetNextOperationPos(sTempString, iSubtractionCharLocation)
                        sFormula = Mid(sTempString, iPreviousOperatorPos + 1, iNextOperatorPos - iPreviousOperatorPos - 1)
                    Else
                        ' There is no further operator
                    End If
                End If
            End If
        End If
        ' Where the sub-formula starts in the whole string, so that only it is replaced.
        iBasicFormulaPos = i + iPreviousOperatorPos + 1

        ' sFormula stays Nothing when no operator was found, which ends the loop in Calculate.
        Return sFormula

    End Function

    ''' <summary>
    ''' Replaces each bracketed positive number with the bare number, e.g. '(3)*C' becomes '3*C'. A
    ''' zero or negative one such as '(-2)' keeps its brackets and still reads as one signed
    ''' operand. Replace changes every copy of that text, and the scan restarts because positions
    ''' have shifted.
    ''' </summary>
    Private Function RemoveBracket(ByVal sFormula As String) As String
        Dim i As Long
        Dim j As Long
        Dim sTempString As String

RestartScan:
        For i = 1 To Len(sFormula)
            If Mid(sFormula, i, 1) = ")" Then
                ' Tries every '(' to the left, not only the matching one; only a span that is a
                ' positive number leads to a change.
                For j = i - 1 To 1 Step -1
                    If Mid(sFormula, j, 1) = "(" Then
                        sTempString = Mid(sFormula, j + 1, i - j - 1)
                        If IsNumeric(sTempString) Then
                            If Val(sTempString) > 0 Then
                                sFormula = Replace(sFormula, Mid(sFormula, j, i - j + 1), sTempString)
                                GoTo RestartScan
                            End If
                        End If
                    End If
                Next
            End If
        Next

        Return sFormula
    End Function
    ''' <summary>
    ''' Needed when a negative value lands after a minus: '10-B*C' with B*C = -6 becomes '10--6',
    ''' then '10+6'.
    ''' </summary>
    Private Function ReplaceDualMinusWithSinglePlus(ByVal sFormula As String) As String
        sFormula = Replace(sFormula, "--", "+")
        Return sFormula
    End Function

    ''' <summary>
    ''' One outer bracket pair is removed first. The split is at the first operator from position 2
    ''' on that is not a sign after "(", so a leading sign stays with the first operand and "(-2)*C"
    ''' splits at "*".
    ''' </summary>
    Private Function PrepareBasicFormulaCalculation(ByVal sSubFormula As String) As Double
        Dim i As Integer
        Dim FirstNumber As String
        Dim SecondNumber As String
        Dim [Operator] As String
        Dim Answer As Double
        ' Strips one pair only when the first '(' opens the text and the first ')' closes it.
        If InStr(sSubFormula, "(", CompareMethod.Text) = 1 And InStr(sSubFormula, ")", CompareMethod.Text) = Len(sSubFormula) Then
            sSubFormula = Mid(sSubFormula, 2, Len(sSubFormula) - 2)
        End If
        For i = 2 To Len(sSubFormula)
            If Mid(sSubFormula, i, 1) = "*" Or Mid(sSubFormula, i, 1) = "/" Or Mid(sSubFormula, i, 1) = "+" _
                Or Mid(sSubFormula, i, 1) = "-" Then
                If (Not Mid(sSubFormula, i - 1, 2) = "(-" And Not Mid(sSubFormula, i - 1, 2) = "(+") And _
                            (Not Mid(sSubFormula, i, 2) = "(-" And Not Mid(sSubFormula, i, 2) = "(+") Then
                    FirstNumber = Mid(sSubFormula, 1, i - 1)
                    SecondNumber = Mid(sSubFormula, i + 1)
                    [Operator] = Mid(sSubFormula, i, 1)
                    Answer = PerformBasicFormulaCalculation(FirstNumber, SecondNumber, [Operator])
                    Exit For
                End If
            End If
        Next i

        ' Answer stays 0 when no operator is found.
        Return Answer
    End Function

    ''' <summary>
    ''' Returns 0 when no operator lies before, so the sub-formula starts at character 1. The
    ''' first character is a sign, not an operator, and is not scanned.
    ''' </summary>
    Private Function GetPreviousOperationPos(ByVal sFormula As String, ByVal nOperatorPos As Long) As Long
        Dim i As Long
        For i = nOperatorPos - 1 To 2 Step -1
            If Mid(sFormula, i, 1) = "*" Or Mid(sFormula, i, 1) = "/" Or Mid(sFormula, i, 1) = "+" _
                        Or Mid(sFormula, i, 1) = "-" Then
                If (Not Mid(sFormula, i - 1, 2) = "(-" And Not Mid(sFormula, i - 1, 2) = "(+") And _
                            (Not Mid(sFormula, i, 2) = "(-" And Not Mid(sFormula, i, 2) = "(+") Then
                    GetPreviousOperationPos = i
                    Exit For
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns the position of the next operator after nOperatorPos, or one past the end when there
    ''' is none, so the caller's Mid runs to the end of the string.
    ''' </summary>
    Private Function GetNextOperationPos(ByVal sFormula As String, ByVal nOperatorPos As Long) As Long
        Dim i As Long
        For i = nOperatorPos + 1 To Len(sFormula)
            If Mid(sFormula, i, 1) = "*" Or Mid(sFormula, i, 1) = "/" Or Mid(sFormula, i, 1) = "+" _
                        Or Mid(sFormula, i, 1) = "-" Then
                ' An operator right after '(' is a sign, not a boundary: in '3*(-2)+C' the '-' at
                ' 4 is skipped and the '+' at 7 ends the operand, giving '3*(-2)'.
                If (Not Mid(sFormula, i - 1, 2) = "(-" And Not Mid(sFormula, i - 1, 2) = "(+") And _
                            (Not Mid(sFormula, i, 2) = "(-" And Not Mid(sFormula, i, 2) = "(+") Then
                    Return i
                End If
            End If
        Next
        Return Len(sFormula) + 1
    End Function
    ''' <summary>
    ''' Evaluates one binary operation from operand text. A bracketed operand such as '(-2)' loses
    ''' its brackets, and its sign is applied after the lookup. Numeric text is parsed; anything
    ''' else is looked up as a calculation variable by name, and an unknown name counts as 0.
    ''' </summary>
    Private Function PerformBasicFormulaCalculation(ByVal FirstOperand As String, _
                            ByVal SecondOperand As String, ByVal [Operator] As String) As Double

        Dim i As Integer
        Dim dblFirstOperand As Double
        Dim dblSecondOperand As Double
        Dim Result As Double
        Dim sFirstOperandSign As String
        Dim sSecondOperandSign As String

        If InStr(FirstOperand, "(") = 1 And InStr(FirstOperand, ")") = Len(FirstOperand) Then
            FirstOperand = Mid(FirstOperand, 2, Len(FirstOperand) - 2)
            If Mid(FirstOperand, 1, 1) = "+" Or Mid(FirstOperand, 1, 1) = "-" Then
                sFirstOperandSign = Mid(FirstOperand, 1, 1)
                FirstOperand = Mid(FirstOperand, 2)
            End If
        End If

        If InStr(SecondOperand, "(") = 1 And InStr(SecondOperand, ")") = Len(SecondOperand) Then
            SecondOperand = Mid(SecondOperand, 2, Len(SecondOperand) - 2)
            If Mid(SecondOperand, 1, 1) = "+" Or Mid(SecondOperand, 1, 1) = "-" Then
                sSecondOperandSign = Mid(SecondOperand, 1, 1)
                SecondOperand = Mid(SecondOperand, 2)
            End If
        End If

        If IsNumeric(FirstOperand) Then
            dblFirstOperand = CType(FirstOperand, Double)
        Else
            For i = 0 To CalcCellList.Count - 1
                If CalcCellList(i).Name = FirstOperand Then
                    dblFirstOperand = CalcCellValue(i)
                    Exit For
                End If
            Next
        End If
        If sFirstOperandSign = "-" Then dblFirstOperand = -dblFirstOperand


        If IsNumeric(SecondOperand) Then
            dblSecondOperand = CType(SecondOperand, Double)
        Else
            For i = 0 To CalcCellList.Count - 1
                If CalcCellList(i).Name = SecondOperand Then
                    dblSecondOperand = CalcCellValue(i)
                    Exit For
                End If
            Next
        End If
        If sSecondOperandSign = "-" Then dblSecondOperand = -dblSecondOperand

        ' Double arithmetic, so dividing by 0 gives an infinity or NaN rather than an exception;
        ' an operator other than these four leaves the result at 0.
        Select Case [Operator]
            Case "*"
                Result = dblFirstOperand * dblSecondOperand
            Case "/"
                Result = dblFirstOperand / dblSecondOperand
            Case "+"
                Result = dblFirstOperand + dblSecondOperand
            Case "-"
                Result = dblFirstOperand - dblSecondOperand
        End Select

        Return Result
    End Function
#End Region
#End Region

#Region " Class Initialization and Destructor"

#Region " Class procedures for initialization and Destruction "
    ''' <summary>
    ''' The lists exist from construction, with Price and Quantity present, so values can be set
    ''' before any configuration.
    ''' </summary>
    Sub New()
        Initialize()
    End Sub
    ''' <summary>
    ''' Recreates the three lists, dropping all groups, variables and formulas, then adds Price and
    ''' Quantity so that the default formula Price*Quantity has its operands.
    ''' </summary>
    Private Sub Initialize()
        GroupVariableList = New ArrayList
        CalcVariableList = New ArrayList
        FormulaVariableList = New ArrayList
        Dim cCalcVar As New CalcVariable
        cCalcVar.Name = CALCITEM_PRICE
        AddCalcCell(cCalcVar)
        cCalcVar = New CalcVariable
        cCalcVar.Name = CALCITEM_QUANTITY
        AddCalcCell(cCalcVar)
    End Sub
#End Region

#End Region

#End Region
End Class
