Imports System.Collections
Imports System.Globalization
Imports System.Text

''' <summary>
''' Text form of a task parameter value, for every type a ScheduledTask2ParamAttribute may name.
''' Both directions use the invariant culture unless a provider is given. A List(Of T) is its
''' items joined by ';', where '\' escapes a ';' or '\' inside an item. An empty text is an empty
''' list, so a list holding one empty item does not survive the round trip.
''' </summary>
Public Module ValueSerialization

    Private Const LIST_SEPARATOR As Char = ";"c
    Private Const LIST_ESCAPE As Char = "\"c

    ''' <summary>
    ''' Throws FormatException (or ArgumentException for an unknown enum name) when the text does
    ''' not fit the type.
    ''' </summary>
    Public Function ParseValue(ByVal tType As Type, ByVal strText As String, ByVal ifpProvider As IFormatProvider) As Object
        If ifpProvider Is Nothing Then ifpProvider = CultureInfo.InvariantCulture
        If IsList(tType) Then
            Dim tItem As Type = tType.GetGenericArguments()(0)
            Dim lstResult As IList = DirectCast(Activator.CreateInstance(tType), IList)
            For Each strItem As String In SplitList(strText)
                lstResult.Add(ParseValue(tItem, strItem, ifpProvider))
            Next
            Return lstResult
        ElseIf tType.IsEnum Then
            Return [Enum].Parse(tType, strText, True)
        ElseIf tType Is GetType(Date) Then
            Return Date.Parse(strText, ifpProvider, DateTimeStyles.RoundtripKind)
        ElseIf tType Is GetType(TimeSpan) Then
            Return TimeSpan.Parse(strText, ifpProvider)
        ElseIf tType Is GetType(Boolean) Then
            Return Boolean.Parse(strText)
        Else
            ' String and the numeric types.
            Return Convert.ChangeType(strText, tType, ifpProvider)
        End If
    End Function

    Public Function SerializeValue(ByVal tType As Type, ByVal objValue As Object) As String
        If objValue Is Nothing Then Return Nothing
        If IsList(tType) Then
            Dim tItem As Type = tType.GetGenericArguments()(0)
            Return String.Join(LIST_SEPARATOR, From objItem In DirectCast(objValue, IEnumerable).Cast(Of Object)()
                                               Select EscapeItem(SerializeValue(tItem, objItem)))
        ElseIf TypeOf objValue Is Date Then
            Return DirectCast(objValue, Date).ToString("o", CultureInfo.InvariantCulture)
        ElseIf TypeOf objValue Is TimeSpan Then
            Return DirectCast(objValue, TimeSpan).ToString("c", CultureInfo.InvariantCulture)
        ElseIf TypeOf objValue Is Double Then
            ' "R" keeps every digit, so the parsed value equals the written one.
            Return DirectCast(objValue, Double).ToString("R", CultureInfo.InvariantCulture)
        ElseIf TypeOf objValue Is IFormattable Then
            Return DirectCast(objValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Else
            Return objValue.ToString()
        End If
    End Function

    Public Function IsList(ByVal tType As Type) As Boolean
        Return tType.IsGenericType AndAlso tType.GetGenericTypeDefinition() Is GetType(List(Of ))
    End Function

    Private Function EscapeItem(ByVal strItem As String) As String
        If strItem Is Nothing Then Return String.Empty
        Return strItem.Replace(LIST_ESCAPE, LIST_ESCAPE & LIST_ESCAPE).Replace(LIST_SEPARATOR, LIST_ESCAPE & LIST_SEPARATOR)
    End Function

    Private Function SplitList(ByVal strText As String) As List(Of String)
        Dim lstItems As New List(Of String)
        If String.IsNullOrEmpty(strText) Then Return lstItems
        Dim sbItem As New StringBuilder
        Dim intIndex As Integer = 0
        While intIndex < strText.Length
            Dim chrCurrent As Char = strText(intIndex)
            ' An escape takes the next character literally; a trailing lone escape is kept.
            If chrCurrent = LIST_ESCAPE AndAlso intIndex + 1 < strText.Length Then
                intIndex += 1
                sbItem.Append(strText(intIndex))
            ElseIf chrCurrent = LIST_SEPARATOR Then
                lstItems.Add(sbItem.ToString())
                sbItem.Clear()
            Else
                sbItem.Append(chrCurrent)
            End If
            intIndex += 1
        End While
        lstItems.Add(sbItem.ToString())
        Return lstItems
    End Function

End Module
