Imports System.IO
Imports Norlanor.Util

''' <summary>
''' A row of the test lists and the data source of the test conditions.
''' </summary>
Public Class Row
    Public Property Name As String
    Public Property Group As String
    Public Property Count As Integer
    Public Property Done As Boolean
    ''' <summary>
    ''' The constructor never sets Level, so it keeps the enum's default, which the Level condition
    ''' in the tests matches against "validationignore".
    ''' </summary>
    Public Property Level As ValidationErrorLevel

    Public Sub New(ByVal name As String, ByVal group As String, ByVal count As Integer, ByVal done As Boolean)
        Me.Name = name
        Me.Group = group
        Me.Count = count
        Me.Done = done
    End Sub
End Class

''' <summary>
''' Lets a test type into an editing box as the keyboard does.
''' </summary>
Friend Class TypingBox
    Inherits UIEditingTextBox

    Public Function Accepts(ByVal c As Char) As Boolean
        Dim e As New KeyPressEventArgs(c)
        OnKeyPress(e)
        ' A character the key handler does not mark handled is inserted at the selection, so Text
        ' grows as it would from the keyboard and later mask checks see it.
        If Not e.Handled Then SelectedText = c
        Return Not e.Handled
    End Function
End Class

''' <summary>
''' Prints a signature element as the print preview does.
''' </summary>
Friend Class PrintedSignature
    Inherits SignatureElement

    Public Function Print(ByVal row As Row) As String
        Dim sb As New System.Text.StringBuilder()
        ' The row is passed as the data item, so the element prints the value of its PropertyName
        ' from it.
        AppendPrintXml(sb, Nothing, 0, 0, row)
        Return sb.ToString()
    End Function
End Class

Public Class NorlanorFormsTests
    ''' <summary>
    ''' Shared row: Name "North cell", Count 5, Done True.
    ''' </summary>
    Private ReadOnly m_row As New Row("North cell", "A", 5, True)

    <Fact>
    Public Sub ConditionsConvertTheRightValueAndCombineByTheirOperator()
        ' The string "5" is converted to match Count's integer 5.
        Assert.True(New Condition("Count", Condition.ConditionOperator.Equals, "5").Evaluate(m_row))
        Assert.True(New Condition("Count", Condition.ConditionOperator.GreaterThan, 4).Evaluate(m_row))
        ' "^north.*" and "\D+ CELL" both match "North cell", so RegExp matching ignores case.
        Assert.True(New Condition("Name", Condition.ConditionOperator.RegExp, "^north.*").Evaluate(m_row))
        Assert.True(New Condition("Name", Condition.ConditionOperator.RegExp, "\D+ CELL").Evaluate(m_row))
        Assert.True(New Condition("Level", Condition.ConditionOperator.Equals, "validationignore").Evaluate(m_row))
        Assert.False(New Condition("Name", Condition.ConditionOperator.Equals, "[NULL]").Evaluate(m_row))
        ' "[NULL]" is not equal to a name that has a value, so Equals fails and NotEqual passes.
        Assert.True(New Condition("Name", Condition.ConditionOperator.NotEqual, "[NULL]").Evaluate(m_row))
        ' "five" cannot be converted for Count, and the condition evaluates to False.
        Assert.False(New Condition("Count", Condition.ConditionOperator.Equals, "five").Evaluate(m_row))

        Dim conditions As New ConditionCollection()
        Dim changes As Integer = 0
        AddHandler conditions.ConditionsChanged, Sub(sender) changes += 1
        ' An empty collection evaluates to True.
        Assert.True(conditions.EvaluateByLogicalOperator(m_row))
        conditions.Add(New Condition("Done", Condition.ConditionOperator.Equals, True, "done"))
        conditions.Add(New Condition("Count", Condition.ConditionOperator.GreaterThan, 9, "big"))
        ' Under the default operator both conditions must hold: Done is true but 5 > 9 is not.
        Assert.False(conditions.EvaluateByLogicalOperator(m_row))
        conditions.LogicalOperator = "OR"
        Assert.True(conditions.EvaluateByLogicalOperator(m_row))
        ' With OR, the tag of the condition that holds ("done") is returned.
        Assert.Equal("done", conditions.EvaluateForTag(m_row))
        conditions.RemoveAt(0)
        conditions.DefaultTag = "small"
        ' After the "done" condition is removed, only "big" is left and it fails, so DefaultTag is
        ' returned.
        Assert.Equal("small", conditions.EvaluateForTag(m_row))
        ' Three events are raised across the two Adds, the operator change, the RemoveAt and the
        ' DefaultTag change.
        Assert.Equal(3, changes)
    End Sub

    <Fact>
    Public Sub ValidatorsCompareRangeAndRequireValues()
        Dim compare As New CompareValidator()
        compare.Operator = Condition.ConditionOperator.GreaterThan
        compare.ValueToCompare = "0"
        compare.PropertyToCompare = String.Empty
        Assert.True(compare.Validate(1, m_row))
        ' With no property set, the value is compared with ValueToCompare "0": 1 > 0 passes, and 0
        ' > 0 fails.
        Assert.False(compare.Validate(0, m_row))
        compare.PropertyToCompare = "Count"
        ' Now the comparison is with the row's Count of 5, and 5 > 5 fails.
        Assert.False(compare.Validate(5, m_row))
        compare.PerformValidationConditions.Add(New Condition("Done", Condition.ConditionOperator.Equals, False))
        ' The row's Done is True, so this condition fails, validation is skipped and the result is
        ' True.
        Assert.True(compare.Validate(5, m_row))

        Dim range As New RangeValidator("1", "10")
        Assert.True(range.Validate(10, m_row))
        Assert.False(range.Validate(11, m_row))
        ' The upper bound of 10 is inclusive, and a non-integer like 1.5 is accepted inside the
        ' range.
        Assert.True(range.Validate(1.5, m_row))

        Dim required As New RequiredFieldValidator()
        Assert.False(required.Validate("", m_row))
        ' An empty string and Nothing both fail.
        Assert.False(required.Validate(Nothing, m_row))
        Assert.True(required.Validate("x", m_row))
    End Sub

    <Fact>
    Public Sub EditMasksLetOnlyTheirCharactersIn()
        Dim box As New TypingBox()
        box.Mask = EditMask.PositiveInteger
        Assert.True(box.Accepts("4"c))
        Assert.False(box.Accepts("-"c))
        Assert.False(box.Accepts("a"c))
        Assert.False(box.Accepts("%"c))

        ' The text is cleared so the "4" typed earlier does not count against the next mask.
        box.Text = ""
        box.Mask = EditMask.SignedCurrency
        For Each c As Char In "-1.2"
            Assert.True(box.Accepts(c))
        Next
        Assert.True(box.Accepts("5"c))
        ' After "-1.25", a third decimal digit and a second point are refused.
        Assert.False(box.Accepts("9"c))
        Assert.False(box.Accepts("."c))
        Assert.Equal("-1.25", box.Text)

        box.Mask = EditMask.Dates
        Assert.True(box.Accepts("1"c))
    End Sub

    <Fact>
    Public Sub SignatureStrokesStartWhereTheYCarriesTheOffset()
        ' Flag, width 40, height 20, then points: (5, 5) starts a stroke to (15, 5); (25, 15)
        ' starts another to (35, 15).
        Dim data As String = "0" & Base36Util.Encode(40, 2) & Base36Util.Encode(20, 2) &
            Base36Util.Encode(5, 2) & Base36Util.Encode(605, 2) & Base36Util.Encode(15, 2) & Base36Util.Encode(5, 2) &
            Base36Util.Encode(25, 2) & Base36Util.Encode(615, 2) & Base36Util.Encode(35, 2) & Base36Util.Encode(15, 2)
        ' Each stroke start has 600 added to its y: 605 stands for y 5, and 615 for y 15.
        Dim meta As New SignatureMetaData(data)
        Assert.Equal(40, meta.Width)
        Assert.Equal(20, meta.Height)

        Using image As Bitmap = SignatureUtil.ToBitmap(data)
            Assert.Equal(Color.Black.ToArgb(), image.GetPixel(10, 5).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), image.GetPixel(30, 15).ToArgb())
            ' The pixel at (20, 10) lies between the two strokes and stays white, so the strokes
            ' are not joined.
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(20, 10).ToArgb())
        End Using

        ' Printed with AutoZoom and no draw before: a recorded height of 20 fills the element's
        ' 40, and one of 0 keeps the scale. The stroke goes from (10, 5) to (20, 5).
        Dim ssf As Integer = CInt(Norlanor.NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)
        Dim element As New PrintedSignature With {.PropertyName = "Name", .Bounds = New Rectangle(0, 0, 100, 40 * ssf)}
        ' Filling a height of 40 from a recorded 20 doubles the coordinates: (10, 5)–(20, 5)
        ' becomes (20, 10)–(40, 10).
        Assert.Contains("x1=""20"" y1=""10"" x2=""40"" y2=""10""", element.Print(New Row("00A0K0A851405", "A", 0, False)))
        Assert.Contains("x1=""10"" y1=""5"" x2=""20"" y2=""5""", element.Print(New Row("00A000A851405", "A", 0, False)))
    End Sub

    <Fact>
    Public Sub AGradientFillsARectangleOfAnySize()
        Using image As New Bitmap(4, 4), g As Graphics = Graphics.FromImage(image)
            NorlanorDraw.FillRectangleGradient(New Rectangle(0, 0, 1, 1), Color.Red, Color.Blue, g)
            ' Even a 1×1 rectangle is filled, and its single pixel gets the end colour, blue.
            Assert.Equal(Color.Blue.ToArgb(), image.GetPixel(0, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ListFiltersAndSeeksItsRows()
        Dim blueprint As String = Path.Combine(Path.GetTempPath(), "vbtests_list.fbp")
        File.WriteAllText(blueprint,
            "<Form Name='L' Width='240' Height='320'><UIList Name='lst' Width='240' Height='320' DataSourcePropertyName='Rows' Style='0'>" &
            "<DataArea Width='240' Height='20'><DataElement Name='n' Width='240' Height='20' PropertyName='Name' Selectable='true'/></DataArea></UIList>" &
            "<Control Name='bar' Top='300' Width='240' Height='20'/></Form>")
        Dim screen As New NorlanorScreen(blueprint)
        ' The bar's left edge defaults to 0, and its top, width and height come from its
        ' attributes.
        Assert.Equal(New Rectangle(0, 300, 240, 20), screen.Controls("bar").Bounds)
        Dim list As UIList = screen.Controls.OfType(Of UIList)().Single()
        list.DataSource = New List(Of Row) From {m_row, New Row("South cell", "A", 2, False), New Row("Gas well", "B", 7, False)}
        Assert.Equal(3, list.FilteredCount)

        Dim open As New FilterSet()
        ' The filter value is the string "False", compared with each row's Boolean Done, and
        ' leaves the two rows not done.
        open.Filters.Add(New Condition("Done", Condition.ConditionOperator.Equals, "False"))
        For Each c As Condition In open.Filters
            list.Filters.Add(c)
        Next
        Assert.Equal(2, list.FilteredCount)

        Assert.True(list.Seek(New Condition("Name", Condition.ConditionOperator.RegExp, "Gas.*")))
        ' The index is into the data source, not the filtered rows: "Gas well" is third in the
        ' source (index 2), though second once filtered.
        Assert.Equal(2, list.SelectedDataSourceIndex)
        ' "North cell" is in the data source but is filtered out (Done True), so the seek fails.
        Assert.False(list.Seek(New Condition("Name", Condition.ConditionOperator.RegExp, "North.*")))
        screen.Dispose()
    End Sub
End Class
