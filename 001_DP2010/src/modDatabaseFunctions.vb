Module modDatabaseFunctions

    ''' <summary>
    ''' Turns a stored data location into one relative to the presentation. An empty string gives
    ''' "". URLs and absolute paths come back unchanged. A relative path is resolved against the
    ''' presentation's folder. In a Jet connection string, only a relative Data Source part is
    ''' rewritten. A string starting with another "Provider=" comes back unchanged.
    ''' </summary>
    Public Function ReplaceSystemFolders(Provider As String, PresentationFileName As String) As String

        Dim arr() As String
        Dim strTmp As String
        Dim i As Integer

        Try
            If Provider = "" Then
                ReplaceSystemFolders = ""
                Exit Function
            End If

            ReplaceSystemFolders = Provider

            If UCase(Left(ReplaceSystemFolders, 7)) = "HTTP://" Then Exit Function
            If UCase(Left(ReplaceSystemFolders, 8)) = "HTTPS://" Then Exit Function
            If UCase(Left(ReplaceSystemFolders, 6)) = "FTP://" Then Exit Function
            If UCase(Left(ReplaceSystemFolders, 7)) = "FILE://" Then Exit Function

            'If a connection string, defined in Publisher, read the connection string and adjust system folders to point to the same folder as the presentation.
            If (Left(ReplaceSystemFolders, 2) <> "\\" And Mid(ReplaceSystemFolders, 2, 2) <> ":\") And UCase(Left(ReplaceSystemFolders, 28)) <> "PROVIDER=MICROSOFT.JET.OLEDB" And Left(UCase(Provider), Len("PROVIDER=")) <> "PROVIDER=" Then

                ' For example, Provider "..\data\x.mdb" with PresentationFileName "C:\a\b\p.pptx"
                ' gives "C:\a\data\x.mdb".
                ReplaceSystemFolders = CalcFolder(Provider, PresentationFileName)

            ElseIf InStr(ReplaceSystemFolders, "\") = 0 And UCase(Left(ReplaceSystemFolders, 28)) <> "PROVIDER=MICROSOFT.JET.OLEDB" And Left(UCase(Provider), Len("PROVIDER=")) <> "PROVIDER=" Then

                ReplaceSystemFolders = ""
                arr = Split(PresentationFileName, "\")
                For i = 0 To UBound(arr) - 1
                    ReplaceSystemFolders = ReplaceSystemFolders & arr(i) & "\"
                Next
                ReplaceSystemFolders = ReplaceSystemFolders & Provider

            ElseIf UCase(Left(ReplaceSystemFolders, 28)) = "PROVIDER=MICROSOFT.JET.OLEDB" Then

                'if a mdb database without a defined folder, glue the folder of the pres onto the beginning of the connection string
                arr = Split(ReplaceSystemFolders, ";")
                ' The string is rebuilt part by part, and every part gets ";" appended. The result
                ' always ends in ";". An empty part after a trailing ";" becomes an extra ";".
                ReplaceSystemFolders = ""
                For i = 0 To UBound(arr)
                    ' Matches "Data Source=" in any case, but only with no spaces around "=".
                    If UCase(Left(arr(i), 12)) = "DATA SOURCE=" Then
                        'read mdb filename
                        strTmp = Right(arr(i), Len(arr(i)) - 12)
                        If (Left(strTmp, 2) <> "\\" And Mid(strTmp, 2, 2) <> ":\") Then
                            ReplaceSystemFolders = ReplaceSystemFolders & "DATA SOURCE=" & CalcFolder(strTmp, PresentationFileName) & ";"
                        Else
                            ' An absolute UNC or drive path keeps its original text.
                            ReplaceSystemFolders = ReplaceSystemFolders & arr(i) & ";"
                        End If
                    Else
                        ReplaceSystemFolders = ReplaceSystemFolders & arr(i) & ";"
                    End If
                Next

            End If

        Catch ex As System.Exception
            'this may be important. Instead of returning an ambiguous message from here, return the message from the exception returned from SQLfunctions.OpenDatabase()
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds an absolute path from Filename, taken relative to the folder holding
    ''' PresentationFileName. Each leading ".." drops one folder. A single leading "." is skipped.
    ''' For example, "..\..\db\x.mdb" with "C:\a\b\c\p.pptx" gives "C:\a\db\x.mdb": UBoundPath
    ''' starts at 3, and iOffset ends at 2.
    ''' </summary>
    Private Function CalcFolder(Filename As String, PresentationFileName As String) As String
        Dim Arr() As String
        Dim FilenameArr() As String
        Dim UBoundPath As Integer
        Dim i As Integer
        Dim iOffset As Integer

        Try

            'split the filename up
            Arr = Split(Filename, "\")
            FilenameArr = Split(PresentationFileName, "\")
            ' The last element is the presentation's own file name, so it is left out of the
            ' folder.
            UBoundPath = UBound(FilenameArr) - 1

            'If the filename starts with a dot, the mdb is in the same folder as the presentation.
            If Arr(0) = "." Then
                ' Only one leading "." is dropped; any ".." after it is copied literally.
                iOffset = 1
            Else
                'for each ..
                For i = 0 To UBound(Arr)
                    If Arr(i) <> ".." Then
                        Exit For
                    Else
                        ' If there are more ".." than folders, UBoundPath goes below 0. No folder
                        ' is then prefixed, and only the rest of Filename is returned.
                        UBoundPath = UBoundPath - 1 'minus 1 from folder length
                        iOffset = iOffset + 1       'add 1 to iOffset
                    End If
                Next
            End If

            CalcFolder = ""
            For i = 0 To UBoundPath
                CalcFolder = CalcFolder & FilenameArr(i) & "\"
            Next

            'the iOffset is the number of "..\" dir identifiers at the start of the Access database filename
            For i = iOffset To UBound(Arr)
                CalcFolder = CalcFolder & Arr(i)
                If i < UBound(Arr) Then
                    CalcFolder = CalcFolder + "\"
                End If
            Next

        Catch ex As System.Exception
            'Throw the exception back up the calling hierarchy for the first calling module to display.
            Throw New System.Exception(ex.Message)
        End Try


    End Function

End Module
