' Stand-in for the extension base class of the ERP host's boUDOExt library. The host makes the
' extension with its parameterless constructor, hands it its business object and raises these
' events: OnInitData when it sets the object up, OnAdd and OnUpdate around a save, each once with
' BeforeAction True (before the save) and once with False (after it).
Public Class UDOExt
    Private business As BusinessObject

    Public Event OnInitData(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
    Public Event OnAdd(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
    Public Event OnUpdate(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)

    Public Sub New()
    End Sub

    Public Property MyBusinessObject As BusinessObject
        Get
            Return business
        End Get
        Friend Set(value As BusinessObject)
            business = value
        End Set
    End Property

    Friend Sub Raise(eventName As String, BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        Select Case eventName
            Case "InitData"
                RaiseEvent OnInitData(BeforeAction, BubbleEvent, ErrorID)
            Case "Add"
                RaiseEvent OnAdd(BeforeAction, BubbleEvent, ErrorID)
            Case "Update"
                RaiseEvent OnUpdate(BeforeAction, BubbleEvent, ErrorID)
        End Select
    End Sub
End Class
