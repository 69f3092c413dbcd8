' Passes the current row's "Report Name" field from _recordset to a late-bound report engine,
' choosing which optional collection arguments to supply. CollectReports chooses by the form's
' _hasSummaryOption and _hasDetailedOption counters. PrepareGroupReports chooses by which supplied
' lists are non-empty. Both need _recordset positioned on a row.
Imports System
Imports System.Collections
Imports System.Windows.Forms
Imports System.Windows.Forms.LinkLabel
Imports WelraTor
Imports System.Linq
Imports System.ComponentModel
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports Pelvera.DirectoryServices

Partial Friend Class ReportExportForm
	Inherits System.Windows.Forms.Form
	
	Private Sub CollectReports(ByRef reportEngine As Object, ByRef includeExtraOptions As Boolean, ByRef summaryReports As Object, ByRef detailedReports As Object, Optional ByRef extraOptions As Object = Nothing)
		' Both counters are evaluated with non-short-circuit And; if neither is positive, no call
		' is made and the output arguments are left as passed.
		If _hasDetailedOption > 0 And _hasSummaryOption > 0 Then
			If Not includeExtraOptions Then
				' Summary goes in the fourth argument slot, detailed in the seventh and
				' extraOptions in the tenth; extraOptions is sent only when includeExtraOptions is
				' True.
				reportEngine.CollectBuiltinReports(_recordset("Report Name").value, 0, False, summaryReports, , , detailedReports)
			Else
				reportEngine.CollectBuiltinReports(_recordset("Report Name").value, 0, False, summaryReports, , , detailedReports, , , extraOptions)
			End If
		ElseIf _hasSummaryOption > 0 Then
			If Not includeExtraOptions Then
				reportEngine.CollectBuiltinReports(_recordset("Report Name").value, 0, False, summaryReports, , )
			Else
				reportEngine.CollectBuiltinReports(_recordset("Report Name").value, 0, False, summaryReports, , , , , , extraOptions)
			End If
		ElseIf _hasDetailedOption > 0 Then 
			If Not includeExtraOptions Then
				reportEngine.CollectBuiltinReports(_recordset("Report Name").value, 0, False, , , , detailedReports)
			Else
				reportEngine.CollectBuiltinReports(_recordset("Report Name").value, 0, False, , , , detailedReports, , , extraOptions)
			End If
		End If
	End Sub
	
	Private Sub PrepareGroupReports(ByRef reportEngine As Object, ByVal groupName As String, ByRef summaryReports As System.Collections.Generic.List(Of Object), ByRef detailedReports As System.Collections.Generic.List(Of Object))
		Dim isAdministratorsGroup As Boolean = False
		Try
			If Not String.IsNullOrEmpty(groupName) Then
				' Needs an exact match; a Nothing or empty name leaves the flag False.
				isAdministratorsGroup = IIf(groupName = "Administrators", True, False)
			End If
			' If both lists are empty, nothing is collected.
			If summaryReports.Count > 0 And detailedReports.Count > 0 Then
				reportEngine.CollectBuiltinGroupsReport(_recordset("Report Name").value, 0, isAdministratorsGroup, True, summaryReports, detailedReports)
			ElseIf summaryReports.Count > 0 Then
				reportEngine.CollectBuiltinGroupsReport(_recordset("Report Name").value, 0, isAdministratorsGroup, True, summaryReports)
			ElseIf detailedReports.Count > 0 Then
				reportEngine.CollectBuiltinGroupsReport(_recordset("Report Name").value, 0, isAdministratorsGroup, True, , detailedReports)
			End If
		Catch ex As Exception
			' Any error, including Count on a Nothing list, is logged here and not rethrown, so
			' callers carry on.
			ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "Schedule", "PrepareReportEX")
		End Try
	End Sub
End Class
