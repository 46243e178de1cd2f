' Holds per-chart display options and saves them as XML. ChartSettingsCollection fills a
' dictionary keyed by eChart with one ChartSettings per chart, choosing bar, pie, area or line as
' each chart's starting type. The dictionary is a SerializableDictionary, so XmlSerializer writes
' and reads it as item/key/value elements. ChartValues stands apart: it carries one chart's labels
' and numbers and computes their minimum, maximum and mean.
Imports System.Xml.Serialization
Imports System.Xml.Schema

Namespace Alrevo.Statistics

  Public Class ChartSettingsCollection
    Public Property SettingsDict As New SerializableDictionary(Of eChart, ChartSettings)
    ''' <summary>
    ''' Each key is added with Add, so it appears once; adding the same key twice would throw
    ''' ArgumentException.
    ''' </summary>
    Public Sub New()
      SettingsDict.Add(eChart.ChartYears, New ChartSettings(eChartType.Bar))
      SettingsDict.Add(eChart.ChartMonth, New ChartSettings(eChartType.Bar))
      SettingsDict.Add(eChart.ChartDepth, New ChartSettings(eChartType.Bar))
      SettingsDict.Add(eChart.ChartDivetime, New ChartSettings(eChartType.Bar))
      SettingsDict.Add(eChart.ChartEntrytime, New ChartSettings(eChartType.Bar))
      SettingsDict.Add(eChart.ChartTemperature, New ChartSettings(eChartType.Bar))
      SettingsDict.Add(eChart.ChartDivetypes, New ChartSettings(eChartType.Pie))
      SettingsDict.Add(eChart.ChartVisibility, New ChartSettings(eChartType.Pie))
      SettingsDict.Add(eChart.ChartWatertype, New ChartSettings(eChartType.Pie))
      SettingsDict.Add(eChart.ChartEntrytype, New ChartSettings(eChartType.Pie))
      SettingsDict.Add(eChart.ChartDeco, New ChartSettings(eChartType.Pie))
      SettingsDict.Add(eChart.ChartRep, New ChartSettings(eChartType.Pie))
      SettingsDict.Add(eChart.ChartSupplyType, New ChartSettings(eChartType.Pie))
      SettingsDict.Add(eChart.ChartGas, New ChartSettings(eChartType.Pie))

      SettingsDict.Add(eChart.ChartDivesDepth, New ChartSettings(eChartType.Area))
      SettingsDict.Add(eChart.ChartDivesDivetime, New ChartSettings(eChartType.Area))
      SettingsDict.Add(eChart.ChartDivesAirusage, New ChartSettings(eChartType.Area))
      SettingsDict.Add(eChart.ChartDivesSAC, New ChartSettings(eChartType.Area))
      SettingsDict.Add(eChart.ChartDivesTemperature, New ChartSettings(eChartType.Line))

      SettingsDict.Add(eChart.ChartDivesMonthOverall, New ChartSettings(eChartType.Area))
    End Sub
  End Class

  Public Class ChartSettings
    ''' <summary>
    ''' These initial values are what a chart gets unless a caller or deserialization overwrites
    ''' them.
    ''' </summary>
    Public Property ChartType As eChartType = eChartType.Bar

    Public Property Animation As Boolean = True
    Public Property ValueLabel As Boolean = False
    Public Property Legend As Boolean = True
    Public Property GridX As Boolean = False
    Public Property GridY As Boolean = True
    Public Property Mirror As Boolean = False
    Public Property LineMarkers As Boolean = False
    Public Property PieHoleRadius As Double = 50.0
    Public Property AreaTransparency As Double = 0.5
    Public Property BarStyleIndex As Integer = 0
    Public Property ZoomLevel As Double = 10
    Public Property ScrollPos As Double = -1
    Public Sub New()
    End Sub
    Public Sub New(pChartType As eChartType)
      ' Chaining keeps every initial value and then overrides only ChartType.
      Me.New()
      Me.ChartType = pChartType
    End Sub
  End Class

  <XmlRoot("dictionary")>
  Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IXmlSerializable
    Public Function GetSchema() As XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
      Return (Nothing)
    End Function
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
      Dim keySerializer As New XmlSerializer(GetType(TKey))
      Dim valueSerializer As New XmlSerializer(GetType(TValue))
      ' Emptiness must be read before Read, which moves past the start tag; a self-closing
      ' dictionary element has no end tag, so the early return keeps ReadEndElement from being
      ' called on the wrong node.
      Dim wasEmpty As Boolean = reader.IsEmptyElement
      reader.Read() ''Advance
      If wasEmpty Then
        Return
      End If
      ' Each pass consumes one whole item element; the loop stops at the dictionary's own end tag.
      While (reader.NodeType <> Xml.XmlNodeType.EndElement)
        reader.ReadStartElement("item")
        reader.ReadStartElement("key")
        ' The nested serializer expects its type's root element inside key, the same layout that
        ' WriteXml produces.
        Dim key As TKey = CType(keySerializer.Deserialize(reader), TKey)
        reader.ReadEndElement()
        reader.ReadStartElement("value")
        Dim value As TValue = CType(valueSerializer.Deserialize(reader), TValue)
        reader.ReadEndElement()
        ' Entries are added to whatever the dictionary already holds, and a repeated key in the
        ' XML throws.
        Me.Add(key, value)
        reader.ReadEndElement()
        ' Skips whitespace between items so the loop test sees either the next item or the closing
        ' tag.
        reader.MoveToContent()
      End While
      ' Consumes the wrapper's end tag so the caller's reader continues after the dictionary.
      reader.ReadEndElement()
    End Sub
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) _
        Implements System.Xml.Serialization.IXmlSerializable.WriteXml

      Dim keySerializer As New XmlSerializer(GetType(TKey))
      Dim valueSerializer As New XmlSerializer(GetType(TValue))

      ' Only items are written; the enclosing element comes from the caller. One entry becomes
      ' item, then key holding the serialized key, then value holding the serialized value.
      For Each key As TKey In Me.Keys
        writer.WriteStartElement("item")
        writer.WriteStartElement("key")
        keySerializer.Serialize(writer, key)
        writer.WriteEndElement()
        writer.WriteStartElement("value")
        Dim value As TValue = Me(key)
        valueSerializer.Serialize(writer, value)
        writer.WriteEndElement()
        writer.WriteEndElement()
      Next
    End Sub
  End Class

  Public Class ChartValues
    Public Property Title As String
    Public Property LabelList As New List(Of String)
    Public Property ValueList As New List(Of Single)
    Public Property MaxY As Single
    Public Property MinY As Single

    Public Function GetMinValue() As Single
      ' With an empty ValueList no value replaces the seed, so Single.MaxValue is returned.
      Dim minSF As Single = Single.MaxValue
      For Each v As Single In Me.ValueList
        If v < minSF Then minSF = v
      Next
      Return minSF
    End Function

    Public Function GetMaxValue() As Single
      ' With an empty ValueList this returns Single.MinValue.
      Dim maxSF As Single = Single.MinValue
      For Each v As Single In Me.ValueList
        If v > maxSF Then maxSF = v
      Next
      Return maxSF
    End Function

    Public Function GetAvgValue() As Single
      Dim sum As Single = 0.0
      For Each v As Single In Me.ValueList
        sum += v
      Next
      ' For values 2, 4 and 9 the sum 15 divided by 3 gives 5; an empty list gives 0 divided by 0,
      ' which is NaN for Single.
      Return sum / Me.ValueList.Count
    End Function

  End Class

End Namespace
