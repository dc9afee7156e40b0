' Holds shared helpers for the patient-pull module: normalising an SSN into 3-2-4 dashed form,
' checking whether a column exists either on a DataRow's table or in a database table, and a
' public wrapper that runs patient processing for one row. The database column check and the
' patient processing use the module-level Settings, which the wrapper assigns from its argument
' before processing starts. Every helper catches its own exceptions, logs them and returns a
' fallback value instead of throwing.
Imports OncoCore
Imports onco.data
Imports onco.business
Partial Module modPatientPull
    'THIS CODE WAS CAREFULLY CONSOLIDATED ON 11/23/2013 BY IMPLEMENTING COMMON ROUTINES THAT ARE CALLED BY DIFFERENT INTERFACES

#Region "Local Variables, Enums and Settings"
    Private Enum ePullType
        Add
        Edit
    End Enum

    Private Enum ePatIDType
        Primary
        Secondary
        Account
    End Enum

#End Region

#Region "Common Code"
#Region "Helper Methods"
    ''' <summary>
    ''' A nine-character value that is numeric or starts with "NS" is split at offsets 0, 3 and 5,
    ''' so "123456789" becomes "123-45-6789". Wrong lengths, invalid characters and exceptions log
    ''' the problem and return the input unchanged. A Nothing input throws inside the Try and comes
    ''' back as Nothing.
    ''' </summary>
    Private Function FormatSSN(ByVal pSSN As String) As String
        Dim ssn As String = ""
        Dim ss1 As String = ""
        Dim ss2 As String = ""
        Dim ss3 As String = ""

        Try
            'determine if it is unformated
            If pSSN.Contains("-") = False Then
                If pSSN.Length = 9 Then
                    If IsNumeric(pSSN) OrElse pSSN.Substring(0, 2) = "NS" Then
                        ss1 = pSSN.Substring(0, 3)
                        ss2 = pSSN.Substring(3, 2)
                        ss3 = pSSN.Substring(5, 4)
                        ssn = String.Format("{0}-{1}-{2}", ss1, ss2, ss3)
                    Else
                        clsSharedMethod.GarnolioLog("There are invalid characters in the patient's SSN and the ssn cannot be formatted correctly.", "", "")
                        Return pSSN
                    End If
                Else
                    clsSharedMethod.GarnolioLog("The unformatted ssn does not have enough characters to be a valid ssn. The SSN cannot be formatted correctly.", "", "")
                    Return pSSN
                End If
            Else
                'otherwise strip the dashes and format the ssn again
                ssn = pSSN.Replace("-", "")
                ' The "NS" prefix is tested on the original dashed string. Input shorter than two
                ' characters throws here and falls to the Catch.
                If IsNumeric(ssn) OrElse pSSN.Substring(0, 2) = "NS" Then
                    ssn = FormatSSN(ssn)
                Else
                    clsSharedMethod.GarnolioLog("There are invalid characters in the patient's SSN and the ssn cannot be formatted correctly.", "", "")
                    Return pSSN
                End If

            End If
        Catch ex As Exception
            LogError(ex, "modPatientPull", "FormatSSN", "", "")
            Return pSSN
        End Try
        Return ssn
    End Function

    ''' <summary>
    ''' Searches only the columns of the row's own table. A Nothing row throws inside the Try and
    ''' yields False.
    ''' </summary>
    Public Function FindColumn(ByVal pColumnName As String, ByVal pdr As DataRow) As Boolean
        Try
            For Each dc As DataColumn In pdr.Table.Columns
                If dc.ColumnName = pColumnName Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            clsSharedMethod.GarnolioLog("There was an error finding the column name. The routine will return false", "", "")
            LogError(ex, "modPatientPull", "FindColumn(String,Datarow)", "", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Queries the SQL Server catalog through the module-level Settings. The table is matched by
    ''' name in sys.objects without checking schema or object type.
    ''' </summary>
    Public Function FindColumn(ByVal pTableName As String, ByVal pColumnName As String) As Boolean
        Try
            Dim SQL As String = ""
            Dim lSQL As New List(Of String)
            With lSQL
                .Add("IF EXISTS(SELECT * FROM sys.columns c ")
                .Add("          WHERE object_id IN (SELECT object_id FROM sys.objects ")
                .Add("                              WHERE sys.objects.name='{0}') AND c.name='{1}')")
                .Add("BEGIN SELECT 1 AS colExists END ")
                .Add("ELSE BEGIN SELECT 0 AS colExists END ")
            End With
            ' Quotes are doubled before the names are inserted into the '{0}' and '{1}' literals,
            ' so a name such as O'Neil stays inside its string.
            SQL = String.Format(Join(lSQL.ToArray(), vbCrLf), Replace(pTableName, "'", "''"), Replace(pColumnName, "'", "''"))
            ShowSQL(SQL)
            ' The query always returns one colExists value of 1 or 0. A null result becomes False.
            Return clsSharedMethod.CBoolNull(GetFieldValue_RV("colExists", SQL, Settings), False)
        Catch ex As Exception
            clsSharedMethod.GarnolioLog("There was an error finding the column name. The routine will return false", "", "")
            LogError(ex, "modPatientPull", "FindColumn(String,String)", "", "")
            Return False
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Public method used only for testing public access
    ''' </summary>
    ''' <param name="pdr"></param>
    ''' <param name="pSet"></param>
    ''' <returns></returns>
    ''' <remarks>By writing this public function, I can assign the settings object as public and then find routines that are not being accessed to analyze them.</remarks>
    Public Function ProcessPatient_PublicAccessTest(ByVal pdr As DataRow, pSet As clsSettings) As Boolean
        Try
            ' Settings must be assigned before processing, because the module's database helpers
            ' read it.
            Settings = pSet
            ProcessPatientFromVarisFamily(pdr)
            Return True
        Catch ex As Exception
            LogError(ex, "modPatientPull", "ProcessPatient_PublicAccessTest", "", "")
            Return False
        End Try
    End Function
#End Region

End Module
