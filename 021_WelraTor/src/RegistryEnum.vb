' Builds SQL for showing one host's enumerated registry keys and runs a registry-key collection
' into the database, using a DataHandler that must be assigned through GObj_DataHandler before any
' query property or collect method is used. The query properties join a column list (the custom
' one from DatabaseHelpers.GetCustom, or Fields) to a WHERE clause on tblRegistryEnum built from
' the handler's host and tab name. Collect and Collect_temp share one flow: use the previous
' status to decide whether to clear old rows, run a collector, then write the new report status
' back into the ByRef argument. Collect creates its collector late-bound by ProgID, while
' Collect_temp uses IxtaVik.RegistryEnumeration and also passes it the owner form, window handle,
' connection manager and app path held by this class.
Option Strict Off
Option Explicit On

Imports IxtaVik
Imports Utilities

''' <summary>
''' The ProgId attribute gives the name COM clients use to create this class.
''' </summary>
<System.Runtime.InteropServices.ProgId("RegistryEnum_NET.RegistryEnum")> Public Class RegistryEnum


    Private m_objDataHandler As DataHandler
    Public _clienthandle As Integer
    Private _CurrentOwner As System.Windows.Forms.Form
    ''' <summary>
    ''' Used only by Collect_temp, which hands it to the collector; it is held as Object, so any
    ''' type is accepted and used late-bound.
    ''' </summary>
    Dim m_objConnectionmgr As Object
    Public Property CurrentOwner() As System.Windows.Forms.Form
        Get
            CurrentOwner = _CurrentOwner
        End Get
        Set(ByVal Value As System.Windows.Forms.Form)
            _CurrentOwner = Value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            m_objConnectionmgr = value
        End Set
    End Property
    ''' <summary>
    ''' The setter takes Object but stores it in a DataHandler field; with Option Strict Off the
    ''' conversion happens at run time and throws there if the value is another type.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            m_objDataHandler = Value
        End Set
    End Property
    Public Property ClientWindowHandle() As Integer
        Get
            ClientWindowHandle = _clienthandle
        End Get
        Set(ByVal Value As Integer)
            _clienthandle = Value
        End Set
    End Property
    ''' <summary>
    ''' With Option Strict Off, the Object returned by Clone is converted back to String() when it
    ''' is assigned to the property result.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim AVar_Values As String()
            Dim AVar_CopiedArray As Object
            AVar_Values = New String() {"HKEY_LOCAL_MACHINE", "HKEY_USERS", "HKEY_CURRENT_CONFIG", "HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER"}
            AVar_CopiedArray = AVar_Values.Clone()
            Categories = AVar_CopiedArray
        End Get
    End Property
    Private ReadOnly Property Default_Where() As String
        Get
            With m_objDataHandler
                ' Example: host PC1 and tab "Registrys-HKEY_USERS" give " From tblRegistryEnum
                ' Where [Host Name] = " plus Quotes("\\PC1") plus " And [Root Key] = " plus
                ' Quotes("HKEY_USERS"); the leading space lets callers append this directly after
                ' a column list.
                Default_Where = " From tblRegistryEnum Where [Host Name] = " & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And [Root Key] = " & DatabaseHelpers.Quotes(Trim(Replace(.GStr_Tab, "Registrys-", "")))
            End With
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            Fields = "[Sub Key], [Key Type]"
        End Get
    End Property
    Private ReadOnly Property CollectionTable() As String()
        Get
            Dim AVar_Values As String()
            Dim AVar_CopiedArray As Object
            AVar_Values = New String() {"tblRegistryEnum"}
            AVar_CopiedArray = AVar_Values.Clone()
            CollectionTable = AVar_CopiedArray
        End Get
    End Property
    Private ReadOnly Property Customized_Query() As String
        Get
            Customized_Query = DatabaseHelpers.GetCustom(m_objDataHandler)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & Default_Where
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim AStr_Where As String
            AStr_Where = Customized_Query
            ' Len returns 0 for both Nothing and an empty string, so a missing custom column list
            ' falls back to Fields.
            If Len(AStr_Where) = 0 Then AStr_Where = Fields
            Query = "Select  " & AStr_Where & Default_Where
        End Get
    End Property
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            IsFiltered = Len(DatabaseHelpers.GetFilter(m_objDataHandler)) <> 0
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            IsCustomized = Len(DatabaseHelpers.GetCustom(m_objDataHandler)) <> 0
        End Get
    End Property

    Public Function Collect(ByRef AStr_Status As String, ByVal ABForced As Boolean, ByVal AStr_RegDisplayType As Object) As Boolean
        Dim AInt_Count As Short, AObj_Collect As Object, AInt_Answer As MsgBoxResult
        With m_objDataHandler
            ' The grid's columns are cleared on every call, including the calls that return early
            ' without collecting.
            .GGrid.ColumnCount = 0
            ' The result stays True on every path except a Cancel answer, so True means the run
            ' was not refused, not that data was collected.
            Collect = True
            ' A forced run ignores the previous status and deletes only rows that belong to this
            ' host.
            If ABForced Then
            Else

                Select Case AStr_Status
                    ' If the previous run finished or failed, the method returns True without
                    ' collecting.
                    Case "Error", "Done"
                        Exit Function
                    Case "Cancelled"
                        If m_objDataHandler.GStr_Interactive = "Y" Then
                            ' OkCancel (1) Or AbortRetryIgnore (2) gives 3, the YesNoCancel style,
                            ' so the dialog shows Yes, No and Cancel.
                            AInt_Answer = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, "SELLETO")
                            If AInt_Answer = MsgBoxResult.Cancel Then
                                Collect = False
                                Exit Function
                            ElseIf AInt_Answer = MsgBoxResult.No Then
                                Exit Function
                            ElseIf AInt_Answer <> MsgBoxResult.Yes Then
                                ' Any other answer collects without clearing the old rows.
                                GoTo StartCollection
                            End If
                        Else
                            ' A non-interactive caller never collects again after a cancelled run.
                            Exit Function
                        End If
                    Case Else
                        ' These deletes run only on the paths that go on to collect.
                        DatabaseHelpers.Zap("tblStatus", .DbName("."), "[Src] like '\\%'")
                        DatabaseHelpers.Zap("tblRegistryEnum", .DbName("."), "")
                        ' The jump skips the host-specific deletes below, because the full wipe
                        ' above already removed those rows.
                        GoTo StartCollection
                End Select
                ' Reached only on a Yes answer: all host status rows and all registry rows are
                ' cleared, and then the host-specific deletes also run.
                DatabaseHelpers.Zap("tblStatus", .DbName("."), "[Src] like '\\%'")
                DatabaseHelpers.Zap("tblRegistryEnum", .DbName("."), "")
            End If

            ' CollectionTable holds one name, so UBound is 0 and the loop runs once, deleting the
            ' tblRegistryEnum rows whose host is "\\" plus GStr_Host.
            For AInt_Count = 0 To UBound(CollectionTable)

                DatabaseHelpers.Zap(CollectionTable(AInt_Count), .DbName("."), "[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host))

            Next AInt_Count

            ' Removes only this host's status row for the current report, so the status read after
            ' collection reflects the new run.
            DatabaseHelpers.Zap("tblStatus", .DbName("."), "Src=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(.CollectionKey()))

StartCollection:
            ' CreateObject throws if this ProgID is not registered on the machine.
            AObj_Collect = CreateObject("ARKSupport70.ARKInfo")

            AObj_Collect.bstrInteractive = m_objDataHandler.GStr_Interactive
            AObj_Collect.ErrorLogFileName = m_objDataHandler.GStr_Path & "SELLETOErrorLog.Log"
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            AObj_Collect.EnumRegistryKey(.GStr_Host, .CollectionKey(), .DbName("."), AStr_RegDisplayType)

            AObj_Collect = Nothing

            ' The status is read back into the ByRef argument so the next call's Select can act on
            ' it.
            AStr_Status = DatabaseHelpers.GetReportStatus("\\" & .GStr_Host, .CollectionKey(), .DbName("."), m_objDataHandler.GStr_Interactive = "Y", "", "", "")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        End With

    End Function
    ''' <summary>
    ''' Uses the same status handling and deletes as Collect; only the collector and what it is
    ''' given differ.
    ''' </summary>
    Public Function Collect_temp(ByRef AStr_Status As String, ByVal ABForced As Boolean, ByVal AStr_RegDisplayType As Object) As Boolean
        Dim AInt_Count As Short, AObj_Collect As Object, AInt_Answer As MsgBoxResult
        With m_objDataHandler
            .GGrid.ColumnCount = 0
            Collect_temp = True
            If ABForced Then
            Else

                Select Case AStr_Status
                    Case "Error", "Done"
                        Exit Function
                    Case "Cancelled"
                        If m_objDataHandler.GStr_Interactive = "Y" Then
                            AInt_Answer = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, "SELLETO")
                            If AInt_Answer = MsgBoxResult.Cancel Then
                                Collect_temp = False
                                Exit Function
                            ElseIf AInt_Answer = MsgBoxResult.No Then
                                Exit Function
                            ElseIf AInt_Answer <> MsgBoxResult.Yes Then
                                GoTo StartCollection
                            End If
                        Else
                            Exit Function
                        End If
                    Case Else
                        DatabaseHelpers.Zap("tblStatus", .DbName("."), "[Src] like '\\%'")
                        DatabaseHelpers.Zap("tblRegistryEnum", .DbName("."), "")
                        GoTo StartCollection
                End Select
                DatabaseHelpers.Zap("tblStatus", .DbName("."), "[Src] like '\\%'")
                DatabaseHelpers.Zap("tblRegistryEnum", .DbName("."), "")
            End If

            For AInt_Count = 0 To UBound(CollectionTable)

                DatabaseHelpers.Zap(CollectionTable(AInt_Count), .DbName("."), "[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host))

            Next AInt_Count

            DatabaseHelpers.Zap("tblStatus", .DbName("."), "Src=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(.CollectionKey()))

StartCollection:
            ' Early-bound creation replaces the ProgID lookup, but the variable is still Object,
            ' so the member calls below are resolved at run time.
            AObj_Collect = New IxtaVik.RegistryEnumeration
            AObj_Collect.IsInteractive = m_objDataHandler.GStr_Interactive
            AObj_Collect.ErrorLogFileName = m_objDataHandler.GStr_Path & "SELLETOErrorLog.Log"
            AObj_Collect.Currenthandle = ClientWindowHandle
            AObj_Collect.CollectionFormowner = CurrentOwner
            AObj_Collect.ConnectionMGRObject = m_objConnectionmgr
            AObj_Collect.Apppath = m_objDataHandler.GStr_Path
            ' Unlike Collect, this call also passes the handler's domain and the fixed report name
            ' "RegistryKeys".
            AObj_Collect.CollectRegistryKeys(.GStr_Host, .CollectionKey(), .DbName("."), AStr_RegDisplayType, m_objDataHandler.GStrDomain, "RegistryKeys")
            AObj_Collect = Nothing
            ' Unlike Collect, this method does not switch the cursor during collection.
            AStr_Status = DatabaseHelpers.GetReportStatus("\\" & .GStr_Host, .CollectionKey(), .DbName("."), m_objDataHandler.GStr_Interactive = "Y", "", "", "")
        End With


    End Function
End Class
