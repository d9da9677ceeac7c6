' Subscribes to the base object's init-data event in both phases, but neither branch does
' anything.
Imports A0020.ut_Com
Imports boUDOExt

Public NotInheritable Class DataInitHandlerOne
    Inherits boUDOExt.UDOExt

    Private Sub DataInitHandlerOne_OnInitData(BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnInitData
        If BeforeAction = True Then
        Else

        End If
    End Sub

End Class
