' Two private checks against a database file opened through OpenDBConnectionEx: one looks for a
' named user table by walking an ADOX catalog, the other infers whether a column exists by trying
' to select it. Each opens its own connection and releases it before returning.
Imports Hyper_V_Suite_Common.mGlob
Partial Public Class DataHandler
#Region "DB Functions"
    Private Function IsTableExistSQL(ByVal DBFile As String, ByRef TabName As String) As Boolean
        Dim cat, Tbl As Object
        Dim objConn As Object = Nothing
        Dim TableFound As Boolean = False
        ' An empty path returns the Boolean default, False, before any catalog work.
        If Len(DBFile) = 0 Then Exit Function
        cat = CreateObject("ADOX.Catalog")
        Tbl = CreateObject("ADOX.Table")
        If OpenDBConnectionEx(objConn, DBFile) = True Then
            cat.ActiveConnection = objConn
            For Each Tbl In cat.Tables
                ' Only entries of type "TABLE" are compared, so views and system tables with the
                ' same name never match.
                If Tbl.Type = "TABLE" Then
                    If Tbl.Name = TabName Then
                        TableFound = True
                    End If
                End If
            Next
            cat = Nothing
            Tbl = Nothing
        End If
        CloseDBConnectionEx(objConn)
        objConn = Nothing
        Return TableFound
    End Function

    Private Function IsColumnExistSQL(ByVal DBFile As String, ByRef TabName As String, _
  ByRef Field_Name As String) As Boolean
        On Error GoTo Found_Error
        Dim objConn As Object = Nothing
        Dim objRec As Object = Nothing
        Dim bReturn As Boolean = True
        If OpenDBConnectionEx(objConn, DBFile) = True Then
            ' Existence is judged only by whether this query opens; both names are concatenated
            ' unquoted into the SQL.
            If OpenRecordsetEx(objConn, objRec, "Select " & Field_Name & " from " & TabName) = True Then
                bReturn = True
            Else
                bReturn = False
            End If
        Else
            bReturn = False
        End If
        CloseRecordsetEx(objRec)
        CloseDBConnectionEx(objConn)
        objConn = Nothing
        objRec = Nothing
        Return bReturn
' Reached only through On Error, since the normal path returns above.
Found_Error:
        ' Any error raised during the check clears the result.
        If Err.Number <> 0 Then
            bReturn = False
        End If
        If IsNothing(objRec) = False Then
            ' ADO state 0 means closed, so only open objects are closed.
            If objRec.State <> 0 Then
                objRec.Close()
            End If
            objRec = Nothing
        End If
        If IsNothing(objConn) = False Then
            If objConn.State <> 0 Then
                objConn.Close()
            End If
            objConn = Nothing
        End If
        Return bReturn
    End Function
#End Region

End Class
