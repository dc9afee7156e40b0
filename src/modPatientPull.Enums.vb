' Defines result codes for processing a patient, split by SSN problem, and a private add-or-edit
' pull kind.
Partial Module modPatientPull
    Public Enum eProcessPatientResult
        ''' <summary>
        ''' Success is listed first, so it takes the value zero, which is also the enum's default.
        ''' </summary>
        Success
        Failure_SSN_Blank
        Failure_SSN_InUse
        Failure_SSN_Format
        Failure_SSN_NotFound
        Failure_SSN_ID_Invalid
        Failure_Save
    End Enum

    Private Enum ePullType
        Add
        Edit
    End Enum
End Module
