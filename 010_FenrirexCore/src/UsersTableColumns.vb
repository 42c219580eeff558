''' <summary>
''' Columns of a users table, indexed from zero in the order listed.
''' </summary>
Public Enum UsersTableColumns
    SamAccountName
    FirstName
    LastName
    Description
    Status
    DirectPath
End Enum
