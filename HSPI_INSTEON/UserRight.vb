''' <summary>
''' Rights of a user of the program: the bits of the core's web user rights.
''' </summary>
Public Enum UserRight
    None = 0
    Admin = 2
End Enum
