' Seeds default rows into two settings tables when they are empty, opening a recordset on each
' table to check for rows and inserting through the same connection. Option Strict Off lets the
' late-bound calls on the Object-typed connection and recordset compile.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ARKWECommon
Partial Public Class DataHandler

    Private Sub EnsureDefaultSettings(ByRef cn As Object)

        Dim rs As Object = Nothing

        ' Access back ends open a late-bound ADODB recordset directly; others obtain it from
        ' mGlob.OpenRecordsetEx.
        If ADConnectionManager.BackEndDatabase = Utilities.DatabaseType.MDB Then
            rs = CreateObject("ADODB.Recordset")

            rs.Open("Select * from [tblTipSetting]", cn, Utilities.DatabaseHelpers.RecordsetCursorType.adOpenForwardOnly, Utilities.DatabaseHelpers.RecordsetLockType.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(cn, rs, "Select * from [tblTipSetting]")
        End If

        ' EOF and BOF are both true only when the query returned no rows.
        If rs.EOF And rs.bof Then
            cn.execute("insert into [tblTipSetting] values ('Y')", , adExecuteNoRecords)
        End If
        rs.close()


        If ADConnectionManager.BackEndDatabase = Utilities.DatabaseType.MDB Then
            rs.Open("Select * from [tblCustomPropertySettings]", cn, Utilities.DatabaseHelpers.RecordsetCursorType.adOpenForwardOnly, Utilities.DatabaseHelpers.RecordsetLockType.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(cn, rs, "Select * from tblCustomPropertySettings")
        End If

        ' The recordset was opened before these inserts, so its state is the same at all five
        ' checks: an empty table gets every default, and a table with any row gets none.
        If rs.EOF And rs.bof Then
            cn.execute("insert into tblCustomPropertySettings values ('ShowActionPane','Y')", , adExecuteNoRecords)
        End If

        If rs.EOF And rs.bof Then
            cn.execute("insert into tblCustomPropertySettings values ('AutoHideMode','Y')", , adExecuteNoRecords)
        End If

        If rs.EOF And rs.bof Then
            cn.execute("insert into tblCustomPropertySettings values ('ActionPaneAlertMSG','Y')", , adExecuteNoRecords)
        End If

        If rs.EOF And rs.bof Then
            cn.execute("insert into tblCustomPropertySettings values ('ShowConfigPane','Y')", , adExecuteNoRecords)
        End If
        If rs.EOF And rs.bof Then
            cn.execute("insert into tblCustomPropertySettings values ('Startup','Y')", , adExecuteNoRecords)
        End If
        rs.close()
        rs = Nothing


    End Sub
End Class
