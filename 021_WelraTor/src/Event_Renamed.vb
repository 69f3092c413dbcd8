' Builds the SELECT text for an event-log report on one host and drives the collection of those
' events. Every query property reads the current tab, host, resource, collection key and table
' timestamp from the DataHandler assigned through GObj_DataHandler, which must be set first. The
' "Events-Saved Logs" tab reads from a saved-logs table, and every other tab reads from a table
' named after the collection key. Collect reads the stored status and decides whether to clear the
' host's old rows and status entry. It then runs an IxtaVik.Events collector, using credentials
' looked up for interactive runs, and reads the status again.
Imports System.Windows.Forms
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports Utilities.DatabaseHelpers
''' <summary>
''' ProgId gives the class this name when it is exposed through COM interop.
''' </summary>
<System.Runtime.InteropServices.ProgId("Event_Renamed_NET.Event_Renamed")> _
Public Class Event_Renamed

	Private m_objDH As DataHandler
	''' <summary>
	''' Set by the caller and handed to the collector only when the tab is "Events-Saved Logs".
	''' </summary>
	Private m_strEventsSavedLogFile As String

	Public WriteOnly Property GObj_DataHandler()
		Set(ByVal Value)
			m_objDH = Value
		End Set
	End Property

	Public ReadOnly Property Categories() As String()
		Get
			Dim CategoriesList(2) As String
			CategoriesList(0) = "Application"
			CategoriesList(1) = "Security"
			CategoriesList(2) = "System"
			Categories = CategoriesList.Clone
			Exit Property
		End Get
	End Property

	'-----------------------------------------------------------------------------------------------------
	'Purpose   : Builds the From clause SQLStatement.
	'-----------------------------------------------------------------------------------------------------
	Private ReadOnly Property FROMClause() As String
		Get
			Dim strFromClause As String = String.Empty
			Dim strTab As String = String.Empty

			With m_objDH
				' Exact string comparison: any other tab text reads "tbl" plus the collection key,
				' so a key of System would read [tblSystem].
				If .GStr_Tab <> "Events-Saved Logs" Then
					' The prefix is computed in both branches but used only on the SQL back end.
					strTab = mGlob.GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
					If ADConnectionManager.BackEndDatabase = 0 Then
						' The clause ends in a Where on Host Name, so Query appends user filters
						' with " And ".
						strFromClause = " From [tbl" & .CollectionKey & "] Where [Host Name]=" & Quotes(.GStr_Host)
					Else
						strFromClause = " From [" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & strTab & "tbl" & .CollectionKey & "] Where [Host Name]=" & Quotes(.GStr_Host)
					End If
				Else
					strTab = mGlob.GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
					If ADConnectionManager.BackEndDatabase = 0 Then
						strFromClause = " From [tblSaved_Logs] Where [Host Name]=" & Quotes(.GStr_Host)
					Else
						strFromClause = " From [" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & strTab & "tblSaved_Logs] Where [Host Name]=" & Quotes(.GStr_Host)
					End If
				End If
			End With

			Return strFromClause.Clone
		End Get
	End Property

	Public ReadOnly Property Fields() As String
		Get
			' One column list serves every tab, so the default query expects both the per-key
			' tables and tblSaved_Logs to have these columns.
			Dim FieldsList As String = "[Event Date], [Event Time], [Description], [Source], [Event Id], [Computer Name], [User Name], [Event Type], [Category]"

			Return FieldsList.Clone
		End Get
	End Property

	Public ReadOnly Property Tables() As String()
		Get
			Dim ReturnList(0) As String
			Dim strTab As String = String.Empty

			With m_objDH
				If .GStr_Tab <> "Events-Saved Logs" Then
					strTab = mGlob.GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
					' Unlike the plain-name path in FROMClause, this name always carries the
					' timestamp prefix, and Collect uses it for both back ends.
					ReturnList(0) = "[" & strTab & "tbl" & m_objDH.CollectionKey & "]"
				Else
					strTab = mGlob.GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
					ReturnList(0) = "[" & strTab & "tblSaved_Logs]"
				End If
			End With

			Return ReturnList.Clone
		End Get
	End Property

	'-----------------------------------------------------------------------------------------------------
	'Purpose     : Get the SELECT CLAUSE of the User defined(Customized) Query
	'-----------------------------------------------------------------------------------------------------
	Private ReadOnly Property mstrGetCustom() As String
		Get
			mstrGetCustom = GetCustom(m_objDH)
		End Get
	End Property

	'-----------------------------------------------------------------------------------------------------
	'Purpose     : Get the WHERE CLAUSE of the defined Query
	'-----------------------------------------------------------------------------------------------------
	Private ReadOnly Property mstrGetFilter() As String
		Get
			mstrGetFilter = GetFilter(m_objDH)
		End Get
	End Property

	'-----------------------------------------------------------------------------------------------------
	'Purpose     : This is the default query(with out Customized Fields/Filters)
	'-----------------------------------------------------------------------------------------------------
	Public ReadOnly Property DefaultQuery() As String
		Get
			Return "Select " & Fields() & FROMClause()
		End Get
	End Property

	'-----------------------------------------------------------------------------------------------------
	'Purpose     : This is the final query that will be executed(merged with User Defined Fields/Filters)
	'-----------------------------------------------------------------------------------------------------
	Public ReadOnly Property Query() As String
		Get
			Dim strSelectClause As String, strWhereClause As String, strQuery As String

			' A custom column list replaces the default list entirely.
			strSelectClause = mstrGetCustom

			If Len(strSelectClause) = 0 Then
				strSelectClause = Fields()
			End If

			strWhereClause = mstrGetFilter

			' Len serves as a truth value: any non-empty filter is joined onto the existing Where
			' with " And ".
			If Len(strWhereClause) Then
				strWhereClause = " And " & strWhereClause
			End If
			strQuery = "Select distinct " & strSelectClause & FROMClause() & strWhereClause

			Return strQuery
		End Get
	End Property

	Public ReadOnly Property IsFiltered() As Boolean
		Get
			Dim strVal As String
			strVal = mstrGetFilter()

			' There is no Trim here, so a filter made only of spaces still counts as filtered.
			If Len(strVal) Then
				IsFiltered = True
			Else
				IsFiltered = False
			End If
		End Get
	End Property

	Public ReadOnly Property IsCustomized() As Boolean
		Get
			Dim strVal As String

			strVal = mstrGetCustom()

			If Len(strVal) Then
				IsCustomized = True
			Else
				IsCustomized = False
			End If
		End Get
	End Property

	Public Property EventsSavedLogFileName() As String
		Get
			EventsSavedLogFileName = m_strEventsSavedLogFile
		End Get
		Set(ByVal Value As String)
			m_strEventsSavedLogFile = Value
		End Set
	End Property

	'-----------------------------------------------------------------------------------------------------
	'Purpose   : Collect the events
	'Input     : ByRef AStr_Status - To get the Collection Status
	'            ABForced - True - to Collect the data
	'                     - False - Not to collect data
	'            AStr_EventLogFile - Event Type for which data has to be Collected

	'-----------------------------------------------------------------------------------------------------
	Public Function Collect(ByRef AStr_Status As String, ByVal ABForced As Boolean, ByVal AStr_EventLogFile As String, Optional ByRef ReportGeneratedDate As String = "") As Boolean

		Dim objEvents As IxtaVik.Events
		Dim objException As Exception
		Dim ICount As Short
		Dim strResource As String
		Dim strUserName As String
		Dim strPassword As String

		Dim strDBEntities As String = String.Empty
		Dim iResp As MsgBoxResult
		Dim strTablePrefix As String = String.Empty

		strUserName = String.Empty
		strPassword = String.Empty

		With m_objDH

			Try
				' Clears the grid's columns before collecting; any exception is swallowed so that
				' it cannot stop the run.
				.GGrid.ColumnCount = 0
			Catch objException
			End Try

            ' Stays True unless the user picks Cancel at the prompt.
            Collect = True
            strTablePrefix = mGlob.GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)

            ' The status is read even on a forced run. Only values 0 and 1 are handled; any other
            ' value leaves strDBEntities empty and the status as passed in.
            If ADConnectionManager.BackEndDatabase = 0 Then
                strDBEntities = m_objDH.DbName(".")
                AStr_Status = GetReportStatus(m_objDH.GStr_Host, m_objDH.CollectionKey, strDBEntities, m_objDH.GStr_Interactive = "Y", m_objDH.GetTableResName("."), ReportGeneratedDate, m_objDH.Gstr_TableTimeStamp)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strDBEntities = m_objDH.SingleSQLDbName(".")
                ' The SQL back end names the error and status tables explicitly with the timestamp
                ' prefix.
                AStr_Status = GetReportStatusWithTableName(m_objDH.GStr_Host, m_objDH.CollectionKey, strDBEntities, m_objDH.GStr_Interactive = "Y", strTablePrefix & "tblError", strTablePrefix & "tblStatus", ReportGeneratedDate)
            End If

            If ABForced = True Then
                'Do NOT check status. Just collect the data
            Else

                'Check the status and tell the user if the collection status is error or completed.

                Select Case AStr_Status
                    ' Error or Done ends without collecting and returns True with the status just
                    ' read.
                    Case "Error"
                        GoTo ExitProcedure
                    Case "Done"
                        GoTo ExitProcedure
                    ' Both spellings of the cancelled status are accepted.
                    Case "Cancelled", "Canceled"
                        'Status may be Cancelled or not available
                        If m_objDH.GStr_Interactive <> "Y" Then
                            GoTo ExitProcedure
                        End If

                        iResp = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", CType(MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question + MsgBoxStyle.OkCancel, MsgBoxStyle), "SELLETO")

                        ' Cancel returns False, and No returns True without collecting. Yes falls
                        ' through to clearing old rows and then collecting, while any other
                        ' response collects without clearing.
                        If iResp = MsgBoxResult.Cancel Then
                            Collect = False
                            GoTo ExitProcedure
                        ElseIf iResp = MsgBoxResult.No Then
                            GoTo ExitProcedure
                        ElseIf iResp = MsgBoxResult.Yes Then
                        Else
                            GoTo ExitFunction
                        End If
                    Case Else
                        ' Any other status, such as no stored entry, collects without clearing old
                        ' rows.
                        GoTo ExitFunction
                End Select
            End If

            '---------------------[End of status checking]--------------------

            'For each access table, Zap off their data
            For ICount = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Rows are keyed by host, so only this host's earlier events are removed.
                    Zap(Tables(ICount), strDBEntities, "[Host Name]=" & Quotes(m_objDH.GStr_Host))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    ZapSQLTable(Tables(ICount), strDBEntities, "[Host Name]=" & Quotes(m_objDH.GStr_Host))
                End If
            Next

            'Set the status field in the Status table into NULL
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The status row is matched on both host and report key, so other reports' entries
                ' stay untouched.
                Zap("tblStatus", strDBEntities, "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(m_objDH.CollectionKey))
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ZapSQLTable("[" & strTablePrefix & "tblStatus]", strDBEntities, "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(m_objDH.CollectionKey))
            End If

ExitFunction:

            'get the UserName and Password only if Interactive
            If .GStr_Interactive = "Y" Then GetUserNamePasswordForDomain(m_objDH.GstrCustomDomainName, strUserName, strPassword)

            objEvents = New IxtaVik.Events
            objEvents.TimeStamp = m_objDH.Gstr_TableTimeStamp
            objEvents.IsInteractive = m_objDH.GStr_Interactive
            objEvents.ConnectAsUser = strUserName
            objEvents.ConnectAsPassword = strPassword

            'In COmmon Control SavedLogFileName set for Saved Logs Only.
            If m_objDH.GStr_Tab = "Events-Saved Logs" Then objEvents.SavedLogFileName = EventsSavedLogFileName

            Cursor.Current = Cursors.WaitCursor
            ' Collection blocks under the wait cursor; only the grid reset is guarded, so
            ' exceptions from here propagate to the caller.
            objEvents.CollectData(m_objDH.GStr_Host, m_objDH.CollectionKey, strDBEntities)

            objEvents = Nothing  'Clear the Objec

            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The status is read again so the caller receives the outcome of this collection
                ' run.
                AStr_Status = GetReportStatus(m_objDH.GStr_Host, m_objDH.CollectionKey, strDBEntities, m_objDH.GStr_Interactive = "Y", m_objDH.GetTableResName("."), ReportGeneratedDate, m_objDH.Gstr_TableTimeStamp)
            Else
                AStr_Status = GetReportStatusWithTableName(m_objDH.GStr_Host, m_objDH.CollectionKey, strDBEntities, m_objDH.GStr_Interactive = "Y", strTablePrefix & "tblError", strTablePrefix & "tblStatus", ReportGeneratedDate)
            End If

            Cursor.Current = Cursors.Default
        End With
        Cursor.Current = Cursors.Default
' Early exits from the status check land here without ever having changed the cursor.
ExitProcedure:
    End Function

End Class
