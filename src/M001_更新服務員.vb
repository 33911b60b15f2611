Imports Microsoft.VisualBasic

''' <summary>
''' Normalises a path typed as a drive path or a UNC-style path.
''' </summary>
Module M001_更新服務員
    '20120124 ADD
    Function CheckPath(ByRef FT As String) As String
        '檢查路徑是否正確
        If Trim(FT) = "" Then
            ' Blank or all-space input returns an empty string and leaves FT as it was.
            CheckPath = ""
            Exit Function
        End If

        '是否以\開頭
        If Left(FT, 1) = "\" Then
            ' A single leading \ becomes \\, so "\srv\x" returns "\\srv\x\".
            If Left(FT, 2) <> "\\" Then
                FT = "\" & FT
            End If
        Else
            ' A path that does not start with \ must start with a letter from C to Z: for a:\x the
            ' upper-cased "A" is below "C", so the message is shown and "" is returned.
            If UCase(Left(FT, 1)) < "C" Or UCase(Left(FT, 1)) > "Z" Then
                MsgBox("路徑錯誤: " + vbCrLf + FT)
                CheckPath = ""
                Exit Function
            Else
                '修正兩個以上\\替換成一個\
                FT = Replace(FT, "\\", "\")
            End If
        End If

        '檢查結尾是否有\
        If Right(FT, 1) <> "\" Then
            ' Adds the trailing \; a UNC-style path keeps any inner doubled backslashes, because
            ' only the drive branch collapses them.
            FT = FT & "\"
        End If

        ' FT is ByRef, so the caller's variable also ends up normalised: C:\a\\b becomes C:\a\b\
        ' in both.
        CheckPath = FT

    End Function

End Module
