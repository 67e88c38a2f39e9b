Imports System.ComponentModel
Imports System.IO

''' <summary>
''' One value of a connected device, as the keyword processors of the device plugins (022) read and
''' substitute it: key, title, description, value (number and text), default, range, format,
''' direction and how the value is turned into text. Save writes every property to the keyword file
''' as ValueDescription/&lt;key&gt;/&lt;property&gt;=&lt;value&gt;, which clsXmlBuilder.GetFullFile reads back as
''' "ValueDescription;key;property;value".
''' </summary>
Public Class ValueDescription
    Implements INotifyPropertyChanged

    ''' <summary>How the value becomes text: a formatted number, plain text, hex bytes or raw bytes.</summary>
    Public Enum InterpreterEnum
        FloatTooth_MACAddress = 0
        AlphanumericText = 1
        DecimalHex = 2
        CustomCode = 3
    End Enum

    ''' <summary>Whether the value is only read from the device, also written to it, or a function.</summary>
    Public Enum DirectionEnum
        Inputonly = 0
        InputOutput = 1
        [Function] = 2
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private ReadOnly _Values As New Dictionary(Of String, Object)

    Private Function GetV(Of T)(Name As String) As T
        Dim o As Object = Nothing
        If _Values.TryGetValue(Name, o) Then Return CType(o, T)
        Return Nothing
    End Function

    Private Sub SetV(Name As String, Value As Object)
        Dim o As Object = Nothing
        If _Values.TryGetValue(Name, o) AndAlso Object.Equals(o, Value) Then Return
        _Values(Name) = Value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Public Property Key As String
        Get
            Return If(GetV(Of String)("Key"), "")
        End Get
        Set(value As String)
            SetV("Key", value)
        End Set
    End Property
    Public Property Title As String
        Get
            Return If(GetV(Of String)("Title"), "")
        End Get
        Set(value As String)
            SetV("Title", value)
        End Set
    End Property
    Public Property Description As String
        Get
            Return If(GetV(Of String)("Description"), "")
        End Get
        Set(value As String)
            SetV("Description", value)
        End Set
    End Property
    Public Property Value As Double
        Get
            Return GetV(Of Double)("Value")
        End Get
        Set(value As Double)
            SetV("Value", value)
        End Set
    End Property
    Public Property ValueAsString As String
        Get
            Return If(GetV(Of String)("ValueAsString"), "")
        End Get
        Set(value As String)
            SetV("ValueAsString", value)
        End Set
    End Property
    Public Property DefaultValue As Double
        Get
            Return GetV(Of Double)("DefaultValue")
        End Get
        Set(value As Double)
            SetV("DefaultValue", value)
        End Set
    End Property
    Public Property DefaultAsString As String
        Get
            Return If(GetV(Of String)("DefaultAsString"), "")
        End Get
        Set(value As String)
            SetV("DefaultAsString", value)
        End Set
    End Property
    Public Property MinimumValue As Double
        Get
            Return GetV(Of Double)("MinimumValue")
        End Get
        Set(value As Double)
            SetV("MinimumValue", value)
        End Set
    End Property
    Public Property MaximumValue As Double
        Get
            Return GetV(Of Double)("MaximumValue")
        End Get
        Set(value As Double)
            SetV("MaximumValue", value)
        End Set
    End Property
    Public Property FormatString As String
        Get
            Return If(GetV(Of String)("FormatString"), "")
        End Get
        Set(value As String)
            SetV("FormatString", value)
        End Set
    End Property
    Public Property Direction As DirectionEnum
        Get
            Return GetV(Of DirectionEnum)("Direction")
        End Get
        Set(value As DirectionEnum)
            SetV("Direction", value)
        End Set
    End Property
    Public Property Interpreter As InterpreterEnum
        Get
            Return GetV(Of InterpreterEnum)("Interpreter")
        End Get
        Set(value As InterpreterEnum)
            SetV("Interpreter", value)
        End Set
    End Property

    ''' <summary>
    ''' Writes every property under ValueDescription/&lt;Key&gt; of the XML file (numbers in invariant
    ''' culture, enums as numbers).
    ''' </summary>
    Public Sub Save(fi As FileInfo, Key As String)
        Dim xml As New clsXmlBuilder
        For Each p In Me.GetType.GetProperties
            If Not p.CanRead OrElse p.GetIndexParameters.Length > 0 Then Continue For
            Dim v As Object = p.GetValue(Me, Nothing)
            Dim s As String
            If TypeOf v Is Double Then
                s = CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
            ElseIf v IsNot Nothing AndAlso v.GetType.IsEnum Then
                s = CInt(v).ToString
            Else
                s = If(v, "").ToString
            End If
            xml.Modify(fi.FullName, "ValueDescription", Key, p.Name, s)
        Next
    End Sub

End Class
