''' <summary>
''' This class holds no members; status options are built by active_status_collection.
''' </summary>
Public Class active_status

#Region "Public Properties"

#End Region

End Class
