' Stand-in for ADECommon's types (the maker's ADE data library): a working replacement.
Namespace ADECommon

    ''' <summary>
    ''' How a value is logged, and for a log source how it logs. Names that mean one type share
    ''' its value.
    ''' </summary>
    Public Enum LogValueTypes
        InsertOnly = 0
        Int = 1
        IntegerValue = 1
        Float = 2
        FloatValue = 2
        [String] = 3
        StringValue = 3
        BoolValue = 4
        ZustandsID = 5
        SollWert = 6
    End Enum

    Public Enum NodeTypes
        Value = 1
        State = 2
        Zustandsdefinition = 2
        CalendarElement = 3
    End Enum

    ''' <summary>
    ''' A state code. The codes and their texts and colours are rows of the table ade.State.
    ''' </summary>
    Public Enum NodeStates
        Undefined = 0
    End Enum

    ''' <summary>
    ''' A data point with its current value. HID is set when it was found through an element.
    ''' </summary>
    Public Class Node
        Friend Sub New(row As DataRow)
            SourceId = CInt(row("SourceId"))
            NodeId = CInt(row("NodeId"))
            Name = row("Name").ToString()
            DisplayName = row("DisplayName").ToString()
            Description = row("Description").ToString()
            NodeType = CType(row("NodeType"), NodeTypes)
            ValueType = CType(row("ValueType"), LogValueTypes)
            Value = DataInterface.ValueOf(row, ValueType)
            ValueTime = If(IsDBNull(row("ValueTime")), Date.MinValue, CDate(row("ValueTime")))
        End Sub

        Public ReadOnly Property SourceId As Integer
        Public ReadOnly Property NodeId As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property NodeType As NodeTypes
        Public ReadOnly Property ValueType As LogValueTypes
        Public ReadOnly Property Value As Object
        Public ReadOnly Property ValueTime As Date
        Public Property HID As String

        ''' <summary>
        ''' The value as display text for its type: a state by its text, a flag as Ja or Nein,
        ''' none as an empty text. The module always passes False as the last argument, the only
        ''' form this replacement knows.
        ''' </summary>
        Public Function FormatNodeValue(value As Object, valueType As LogValueTypes, flag As Boolean) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Select Case valueType
                Case LogValueTypes.ZustandsID
                    Return DataInterface.GetNodeStateText(CType(value, NodeStates))
                Case LogValueTypes.BoolValue
                    Return If(CBool(value), "Ja", "Nein")
                Case Else
                    Return CStr(value)
            End Select
        End Function
    End Class

End Namespace
