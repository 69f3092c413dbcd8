' Builds the SQL for a services report on either an Access or a SQL Server back end, and runs the
' data collection that fills its tables. The report category comes from the handler's tab name,
' which selects both the table (SQLFrom) and the column list (Fields). Query joins the custom
' columns (or Fields) with SQLFrom and the handler's filter. Collect checks the earlier run's
' status, clears this host's rows, runs an IxtaVik.Service collector and reads back the new
' status. GObj_DataHandler must be set before any other member is used, because every member reads
' the shared handler.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports Utilities
Imports Utilities.DatabaseHelpers

<System.Runtime.InteropServices.ProgId("Service_NET.Service")> Public Class Service
    ''' <summary>
    ''' Shared by every property and by Collect; it stays Nothing until GObj_DataHandler is
    ''' assigned, so reading any member earlier throws a NullReferenceException.
    ''' </summary>
    Private mObj_DataHandler As DataHandler

    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            ' The value arrives as Object, so a value of any other type fails this cast with an
            ' InvalidCastException; Nothing passes through unchanged.
            mObj_DataHandler = CType(Value, DataHandler)

        End Set
    End Property

    Public ReadOnly Property Categories() As String()
        Get

            Dim Str_Temp As String()

            ' These three names are the categories that SQLFrom and Fields recognise after the
            ' "Services-" prefix is removed from the tab name.
            Dim Pop_Temp As String() = {"General", "Control", "Dependency"}

            Str_Temp = CType(Pop_Temp.Clone(), String())
            Categories = Str_Temp
        End Get
    End Property

    Public ReadOnly Property CompCategories() As String()
        Get
            Dim Pop_Temp As String() = {"General"}

            Dim Str_Temp As String()
            Str_Temp = CType(Pop_Temp.Clone(), String())
            CompCategories = Str_Temp
        End Get
    End Property

    'Return the SQL to use in the FROM clause.
    Private ReadOnly Property SQLFrom() As String
        Get

            Dim LStr_TempFrom As String

            Dim LStr_TableOwner As String = String.Empty
            ' The prefix is built from the resource and the table timestamp and is put in front of
            ' table names only in the SQL Server form; Access uses the bare table names.
            LStr_TableOwner = GetSQLTablesPrefixName(mObj_DataHandler.GStr_Resource, mObj_DataHandler.Gstr_TableTimeStamp)

            'Depending on the Category and the back end, we return the correct FROM clause.
            Dim LStr_Category As String
            ' Removing the prefix maps a tab such as "Services-Control" to "Control". General and
            ' Control read the same table and differ only in the columns that Fields returns.
            LStr_Category = Replace(mObj_DataHandler.GStr_Tab, "Services-", "")
            If LStr_Category = "General" OrElse LStr_Category = "Control" Then
                If ADConnectionManager.BackEndDatabase = enDataBackEnd.MSAccess Then
                    ' Host names are stored with a leading double backslash, so host PC1 is
                    ' matched against the quoted text \\PC1. The clause already holds a Where, and
                    ' Query relies on this to add its filter with And.
                    LStr_TempFrom = " From tblServices Where [Host Name]=" & Quotes("\\" & mObj_DataHandler.GStr_Host)
                Else
                    ' SQL Server needs a three-part name, database.dbo.[prefix + table], because
                    ' the database comes from ADConnectionManager and not from the connection
                    ' default.
                    LStr_TempFrom = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & LStr_TableOwner & "tblServices] Where [Host Name]=" & Quotes("\\" & mObj_DataHandler.GStr_Host)
                End If
            ElseIf LStr_Category = "Dependency" Then
                If ADConnectionManager.BackEndDatabase = enDataBackEnd.MSAccess Then
                    LStr_TempFrom = " From tblDependencies Where [Host Name]=" & Quotes("\\" & mObj_DataHandler.GStr_Host)
                Else
                    LStr_TempFrom = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & LStr_TableOwner & "tblDependencies] Where [Host Name]=" & Quotes("\\" & mObj_DataHandler.GStr_Host)
                End If
            Else
                ' Any other category gives an empty string here.
                LStr_TempFrom = "" 'Bad
            End If

            SQLFrom = LStr_TempFrom
        End Get
    End Property


    'We return the SQL to use in the SELECT section.
    'Depending on the category.
    Public ReadOnly Property Fields() As String
        Get
            Dim LStr_TempFrom As String
            Dim LStr_Category As String
            LStr_Category = Replace(mObj_DataHandler.GStr_Tab, "Services-", "")
            If LStr_Category = "General" Then
                ' Each list must name columns of the table that SQLFrom picks for the same
                ' category: tblServices for General and Control, tblDependencies for Dependency.
                LStr_TempFrom = "[Display Name], [StartUp], [Service Type], [Account], [Current State]"

            ElseIf LStr_Category = "Control" Then
                LStr_TempFrom = "[Display Name] , [Service Name], [Service Type], [Error Control], [Group], [Path]"

            ElseIf LStr_Category = "Dependency" Then
                LStr_TempFrom = "[Display Name], [Dependencies]"
            Else
                LStr_TempFrom = "" 'Bad
            End If
            Fields = LStr_TempFrom
        End Get
    End Property

    'Return all the tables used by the service reports
    Public ReadOnly Property Tables() As String()
        Get
            ' Two elements, indexes 0 and 1. Collect loops up to UBound of this array, so a table
            ' added here is also cleared for the host before each collection.
            Dim Pop_Temp(1) As String

            'get prefix string
            Dim LStr_TableOwner As String = String.Empty
            LStr_TableOwner = GetSQLTablesPrefixName(mObj_DataHandler.GStr_Resource, mObj_DataHandler.Gstr_TableTimeStamp)

            Pop_Temp(0) = "[" & LStr_TableOwner & "tblServices]"
            Pop_Temp(1) = "[" & LStr_TableOwner & "tblDependencies]"

            Tables = CType(Pop_Temp.Clone(), String())

        End Get
    End Property

    'Return the getCustom clause
    Private ReadOnly Property GetCustom() As String
        Get
            ' Passes the whole handler to the helper, which works out the custom column list; an
            ' empty result means no customisation.
            GetCustom = DatabaseHelpers.GetCustom(mObj_DataHandler)
        End Get
    End Property

    'Return the GetFilter clause
    Private ReadOnly Property GetFilter() As String
        Get
            GetFilter = DatabaseHelpers.GetFilter(mObj_DataHandler)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            Dim LStr_Temp As String

            ' Unlike Query, this ignores both the custom columns and the filter, and it does not
            ' use distinct.
            LStr_Temp = "Select  " & Fields & SQLFrom
            DefaultQuery = LStr_Temp
        End Get
    End Property

    'Query = Select Custom + From + Filter
    Public ReadOnly Property Query() As String
        Get
            Dim LStr_Temp As String
            Dim LStr_Where As String
            Dim LStr_Custom As String

            LStr_Custom = GetCustom
            'have to add the Fields
            If Len(LStr_Custom) = 0 Then LStr_Custom = Fields

            'ajoute le Where pour le filtre
            LStr_Where = GetFilter

            'ajout les " And " si nécessaire
            If Len(LStr_Where) <> 0 Then
                ' The filter is appended with And because SQLFrom always ends in a Where on [Host
                ' Name].
                LStr_Where = " And " & LStr_Where
            End If


            ' For the Dependency tab with no custom columns, this gives Select distinct [Display
            ' Name], [Dependencies] From tblDependencies Where [Host Name]= the quoted \\host,
            ' then And and the filter.
            LStr_Temp = "Select distinct " & LStr_Custom & SQLFrom & LStr_Where

            Query = LStr_Temp
        End Get
    End Property

    'Ask if there is filter or custom
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            ' Calls the helper directly instead of going through GetFilter, with the same result.
            IsFiltered = Not (Len(DatabaseHelpers.GetFilter(mObj_DataHandler)) = 0)
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            IsCustomized = Not (Len(DatabaseHelpers.GetCustom(mObj_DataHandler)) = 0)
        End Get
    End Property

    ''' <summary>
    ''' Returns True unless the user chooses Cancel at the prompt. The report status is passed back
    ''' through AStr_Status. When ABForced is True, the status check is skipped and the host's
    ''' tables are always cleared before collecting.
    ''' </summary>
    Public Function Collect(ByRef AStr_Status As String, ByVal ABForced As Boolean, Optional ByRef ReportGeneratedDate As String = "") As Boolean
        Dim LStr_DbName As String
        Dim LStr_TableOwner As String = String.Empty

        Dim I_Temp As Short
        Dim Bln_Temp As Boolean

        Dim Obj_ServiceDC As IxtaVik.Service

        Dim MsgBoxDec As MsgBoxResult

        LStr_DbName = String.Empty

        Bln_Temp = False

        '---------------------------------------
        'This Part is common to all collectors
        '------------------------------------------------------------------------------------------
        With mObj_DataHandler
            'Utile pour la connection SQL Server.
            LStr_TableOwner = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)

            'We ask if this is an interactive report
            If mObj_DataHandler.GStr_Interactive = "Y" Then
                ' Kept so the status read after collection uses the same interactive flag as the
                ' earlier check.
                Bln_Temp = True
            Else
                Bln_Temp = False
            End If

            'We clear the screen before starting collection
            If Not .GGrid Is Nothing Then .GGrid.ColumnCount = 0

            'We set this to True : we can do anything
            Collect = True

            'Find out database name
            If ADConnectionManager.BackEndDatabase = enDataBackEnd.MSAccess Then
                'Find out database name
                LStr_DbName = .DbName(".")
            ElseIf ADConnectionManager.BackEndDatabase = enDataBackEnd.SQLServer Then
                ' If the back end is neither Access nor SQL Server, LStr_DbName stays empty and is
                ' passed to the collector that way.
                LStr_DbName = .SingleSQLDbName(".")
            End If

            'Forced ?
            If Not ABForced Then

                ' Access looks up status through the resource table name and the timestamp. SQL
                ' Server reads the prefixed tblError and tblStatus tables directly.
                If ADConnectionManager.BackEndDatabase = enDataBackEnd.MSAccess Then
                    AStr_Status = GetReportStatus("\\" & .GStr_Host, .CollectionKey, LStr_DbName, (mObj_DataHandler.GStr_Interactive = "Y"), .GetTableResName("."), ReportGeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
                Else
                    AStr_Status = GetReportStatusWithTableName("\\" & .GStr_Host, .CollectionKey, LStr_DbName, (mObj_DataHandler.GStr_Interactive = "Y"), LStr_TableOwner & "tblError", LStr_TableOwner & "tblStatus", ReportGeneratedDate)
                End If

                ' Error and Done both leave at once, returning True, with the tables untouched and
                ' the status already passed back.
                If AStr_Status = "Error" Then
                    Exit Function
                ElseIf AStr_Status = "Done" Then
                    Exit Function
                ElseIf AStr_Status = "Canceled" Then
                    ' Cancel returns False. No leaves with True and no collection. Yes falls
                    ' through to clearing the tables and then collects. Any other result jumps to
                    ' collection without clearing.
                    MsgBoxDec = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "SELLETO")

                    If MsgBoxDec = vbCancel Then
                        'No more
                        Collect = False
                        Exit Function
                    ElseIf MsgBoxDec = vbNo Then
                        Exit Function
                    ElseIf MsgBoxDec = vbYes Then
                        'Refresh : clear the tables and recollect data.
                    Else
                        GoTo StartCollect
                    End If
                Else
                    ' Any status other than Error, Done or Canceled skips the clearing and
                    ' collects straight away.
                    GoTo StartCollect
                End If

            End If

            '------------------------------------------------------------------------------------------
            '---------------------------------------
            'This Part is specific to each report

            'Clear tables for current machine
            For I_Temp = CShort(0) To CShort(UBound(Tables))
                'clear table
                If ADConnectionManager.BackEndDatabase = enDataBackEnd.MSAccess Then
                    ' Only rows whose [Host Name] matches this host are deleted, so data already
                    ' collected for other hosts stays.
                    Zap(Tables(I_Temp), .DbName("."), "[Host Name]=" & Quotes("\\" & .GStr_Host))
                Else
                    ZapSQLTable(Tables(I_Temp), .SingleSQLDbName("."), "[Host Name]=" & Quotes("\\" & .GStr_Host))
                End If
            Next

            ' Removing this host's status row for this report means the status read after
            ' collection reflects only the new run.
            If ADConnectionManager.BackEndDatabase = enDataBackEnd.MSAccess Then
                'Clear status table
                Zap("tblStatus", .DbName("."), "Src=" & Quotes("\\" & .GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
            Else
                'Clear status table
                ZapSQLTable(LStr_TableOwner & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes("\\" & .GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
            End If

        End With

' Reached either after the tables were cleared or by a GoTo that skipped clearing.
StartCollect:
        'Collect

        '----------------------------------------------
        ' new Service component appel of the beginning collection
        '----------------------------------------------
        Obj_ServiceDC = New IxtaVik.Service()

        With mObj_DataHandler
            'This must be set before calling service.
            Obj_ServiceDC.IsInteractive = mObj_DataHandler.GStr_Interactive
            Obj_ServiceDC.ErrorLogFileName = mObj_DataHandler.GStr_Path & "SELLETOErrorLog.Log"


            ' set the timestamp for the Table Name 
            Obj_ServiceDC.TimeStamp = mObj_DataHandler.Gstr_TableTimeStamp

            ' For non-interactive runs these stay empty, so the collector receives empty
            ' credentials.
            Dim LStr_UserName As String = String.Empty
            Dim LStr_Password As String = String.Empty
            'We ask if this is an interactive report
            If .GStr_Interactive = "Y" Then  'interactive report
                'Get the user and password for the current domain (if any).
                ADConnectionManager.GetUserNamePasswordForDomain(.GstrCustomDomainName, LStr_UserName, LStr_Password)
            End If

            Obj_ServiceDC.ConnectAsUser = LStr_UserName
            Obj_ServiceDC.ConnectAsPassword = LStr_Password

            'call collect
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
            Obj_ServiceDC.CollectData(.GStr_Host, .CollectionKey, LStr_DbName)
            ' After the collector finishes, the status is read again so the caller gets the
            ' outcome of this run.
            Obj_ServiceDC = Nothing

            ' took the status of the report 
            If ADConnectionManager.BackEndDatabase = enDataBackEnd.MSAccess Then
                'Get the (new) status.
                AStr_Status = GetReportStatus("\\" & .GStr_Host, .CollectionKey, LStr_DbName, Bln_Temp, .GetTableResName("."), ReportGeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
            Else
                'Get the (new) status.
                AStr_Status = GetReportStatusWithTableName("\\" & .GStr_Host, .CollectionKey, LStr_DbName, Bln_Temp, LStr_TableOwner & "tblError", LStr_TableOwner & "tblStatus", ReportGeneratedDate)
            End If

            ' The wait cursor is set only on the collection path; the earlier exits never change
            ' the cursor.
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        End With


        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

    End Function

End Class
