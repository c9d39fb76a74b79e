' Stand-in for the OPC DA .NET API: the members of Opc and Opc.Da that CommOPCHart calls.
Imports System.Xml

Namespace Global.Opc
    Public Class Specification
        Public Shared ReadOnly COM_DA_20 As New Specification
    End Class

    Public Class ItemIdentifier
        Public Property ItemName As String
    End Class

    Public Class ResultID
        ''' <summary>
        ''' Friend in this stub; the OPC .NET API makes these result codes public.
        ''' </summary>
        Friend Shared ReadOnly S_OK As New ResultID("S_OK", 0)
        Friend Shared ReadOnly E_UNKNOWN_ITEM_NAME As New ResultID("E_UNKNOWN_ITEM_NAME", &HC0040007)

        Public ReadOnly Property Name As XmlQualifiedName
        Public ReadOnly Property Code As Integer

        Private Sub New(ByVal sName As String, ByVal iCode As Integer)
            Name = New XmlQualifiedName(sName)
            Code = iCode
        End Sub
    End Class

    Public Class IdentifiedResult
        Inherits ItemIdentifier
        Public Property ResultID As ResultID
    End Class

    Public Interface IRequest
    End Interface
End Namespace

Namespace Global.Opc.Da
    Public Enum qualityBits
        ''' <summary>
        ''' Only good is named here, unlike the OPC .NET API, which also names bad (0), uncertain
        ''' and their sub-states.
        ''' </summary>
        good = &HC0
    End Enum

    Public Structure Quality
        Public Property QualityBits As qualityBits
    End Structure

    Public Class Item
        Inherits ItemIdentifier
    End Class

    Public Class ItemResult
        Inherits Item
        Public Property ResultID As ResultID
    End Class

    Public Class ItemValue
        Inherits ItemIdentifier
        Public Property Value As Object
        Public Property Quality As Quality
        Public Property QualitySpecified As Boolean
        Public Property TimestampSpecified As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A copy whose array value can be changed without changing the source's.
        ''' </summary>
        Public Sub New(ByVal Source As ItemValue)
            ItemName = Source.ItemName
            Value = If(TypeOf Source.Value Is Array, CType(Source.Value, Array).Clone(), Source.Value)
            Quality = Source.Quality
            QualitySpecified = Source.QualitySpecified
            TimestampSpecified = Source.TimestampSpecified
        End Sub
    End Class

    Public Class ItemValueResult
        Inherits ItemValue
    End Class

    Public Class SubscriptionState
        Public Property Active As Boolean
        Public Property UpdateRate As Integer
        Public Property ClientHandle As Object
    End Class

    <Flags>
    Public Enum SubscriptionStateMask
        ClientHandle = 1
        Active = 2
    End Enum

    Public Delegate Sub WriteCompleteEventHandler(ByVal requestHandle As Object, ByVal results As IdentifiedResult())
End Namespace
