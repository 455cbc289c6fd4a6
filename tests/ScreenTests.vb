Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading

Public Class ScreenTests

    Private Enum TestColour
        Red
        Green
    End Enum

    <Fact>
    Public Sub ScalarValuesReadBackWhatIsWrittenWhateverTheCulture()
        Dim ciSaved As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' German culture uses a comma as the decimal separator, so a culture-dependent format
        ' would fail the round trip or the dot check below.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' Covers separator characters in text, Int32 and Int64, Decimal, Double, Boolean, a
            ' date with milliseconds, a TimeSpan and an enum.
            Dim arrValues As Object() = {"a;b=c", 42, 9000000000L, 1234.5D, 0.1R, True, New Date(2024, 2, 29, 13, 45, 10, 250), New TimeSpan(1, 2, 3, 4), TestColour.Green}
            For Each objValue In arrValues
                Dim strText As String = ValueSerialization.SerializeValue(objValue.GetType(), objValue)
                ' Each boxed value must come back equal, with the same runtime type, after a round
                ' trip through text.
                Assert.Equal(objValue, ValueSerialization.ParseValue(objValue.GetType(), strText, Nothing))
            Next
            ' The stored text itself must use a dot, so the value reads the same on any machine.
            Assert.Equal("1234.5", ValueSerialization.SerializeValue(GetType(Decimal), 1234.5D))
        Finally
            Thread.CurrentThread.CurrentCulture = ciSaved
        End Try
    End Sub

    <Fact>
    Public Sub ListItemsKeepSeparatorsAndEscapes()
        ' The items include a semicolon, a backslash, an empty item and a trailing backslash.
        ' These check that ; separates items and \ escapes both itself and the separator.
        Dim lstText As New List(Of String) From {"a;b", "c\d", "", "e\"}
        Dim strText As String = ValueSerialization.SerializeValue(lstText.GetType(), lstText)
        Assert.Equal(lstText, ValueSerialization.ParseValue(lstText.GetType(), strText, Nothing))

        Dim lstDates As New List(Of Date) From {New Date(2024, 1, 2), New Date(2025, 12, 31, 23, 59, 0)}
        Assert.Equal(lstDates, ValueSerialization.ParseValue(lstDates.GetType(), ValueSerialization.SerializeValue(lstDates.GetType(), lstDates), Nothing))

        ' Empty text gives an empty list rather than a parse failure.
        Assert.Empty(ValueSerialization.ParseValue(GetType(List(Of Integer)), String.Empty, Nothing))
    End Sub

    <Fact>
    Public Sub TextThatDoesNotFitTheTypeThrows()
        ' One item that is not an integer fails the whole list with a FormatException.
        Assert.Throws(Of FormatException)(Function() ValueSerialization.ParseValue(GetType(List(Of Integer)), "1;x", Nothing))
    End Sub

    <Fact>
    Public Sub GridShowsParametersAndReportsEachChange()
        Using cpgGrid As New CustomPropertyGrid
            ' Quantity is required, and the grid shows this by adding " *" to its display name.
            Dim cpQuantity As New CustomPropertyGrid.CustomProperty("Quantity", GetType(Integer), True, "Printing", "Number of labels", Nothing)
            Dim cpBatches As New CustomPropertyGrid.CustomProperty("Batches", GetType(List(Of String)), False, "Printing", "Batches", Nothing)
            cpgGrid.SetCustomProperties(New List(Of CustomPropertyGrid.CustomProperty) From {cpQuantity, cpBatches})
            Dim lstChanged As New List(Of CustomPropertyGrid.CustomProperty)
            AddHandler cpgGrid.CustomPropertyChanged, Sub(sender, e) lstChanged.Add(e.Property)

            ' The grid's SelectedObject exposes each custom property as a PropertyDescriptor,
            ' which is how the grid edits them.
            Dim pdcProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(cpgGrid.SelectedObject)
            Dim pdQuantity As PropertyDescriptor = pdcProperties("Quantity")
            Assert.Equal("Printing", pdQuantity.Category)
            Assert.Equal("Quantity *", pdQuantity.DisplayName)
            ' Values go through the descriptor's converter, as they would when typed into the
            ' grid.
            pdQuantity.SetValue(cpgGrid.SelectedObject, pdQuantity.Converter.ConvertFromString("7"))

            ' A list is typed as its parameter text.
            Dim pdBatches As PropertyDescriptor = pdcProperties("Batches")
            pdBatches.SetValue(cpgGrid.SelectedObject, pdBatches.Converter.ConvertFromString("B1;B\;2"))

            ' The change event fires once per property, in the order of the edits.
            Assert.Equal({cpQuantity, cpBatches}, lstChanged)
            Assert.Equal(7, cpQuantity.Value)
            ' The escaped separator in B\;2 becomes a literal semicolon inside a single item.
            Assert.Equal(New List(Of String) From {"B1", "B;2"}, cpBatches.Value)
        End Using
    End Sub

End Class
