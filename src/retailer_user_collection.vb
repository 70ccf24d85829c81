' Typed list of retailer_user objects built on CollectionBase. Add stores each object in the inner
' list, and the default indexer casts it back by position.
Imports System.Web.HttpContext
Public Class retailer_user_collection
    Inherits System.Collections.CollectionBase

#Region "Methods"
    Public Sub Add(ByVal NewObj As retailer_user)
        List.Add(NewObj)
    End Sub

    Public Sub New()
    End Sub

    Public Default ReadOnly Property retailer_user(ByVal Index As Integer) As retailer_user
        Get
            Dim MyObj As retailer_user
            ' CType fails if the slot holds a different type, and an index outside the list
            ' throws.
            MyObj = CType(List.Item(Index), retailer_user)
            Return MyObj
        End Get
    End Property


#End Region

End Class
