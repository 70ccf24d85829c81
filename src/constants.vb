''' <summary>
''' The shared enums that the classes use unqualified.
''' </summary>
Public Enum cREQUEST_EDIT_RECORD_LOCK_RESULT
    not_found = 0
    success = 1
    locked = 2
End Enum

''' <summary>
''' inactive is the temp-record state (-1) that the expired-unused-record queries select.
''' </summary>
Public Enum cSNC_ACTIVE_STATES
    inactive = -1
End Enum

Public Enum cSNC_PUBLIC_STATES
    not_public_item = 0
End Enum

Public Enum cProject_type
    our_project = 0
End Enum

Public Enum enu_user_types
    retailer = 3
End Enum

Public Class constants
    Public Enum auth_role_types
        import = 3
    End Enum
End Class
