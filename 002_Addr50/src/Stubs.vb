Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports System.Windows
Imports System.Web


''' <summary>
''' Several routines here have empty bodies, so calling them does nothing.
''' </summary>
Module Stubs


    ' *************************************************************************************************
    '  * Stubs - Program stubs                                                                          *
    ' *************************************************************************************************
    Public xlateforce As String

   ' * translation flags for XMLXLate
    Public XLATE_TRANSLATE As String
    Public XLATE_VARIABLES As String

	' ***************************************************************************************************
	' * Standard translation paradigm calls the translate method for filing tags 
	' ***************************************************************************************************


	Public Sub XMLXLate(ByRef Node As Object, Optional ByRef XPath As String = "", Optional ByRef Flags As String = "")

	End Sub


	Public Sub XMLMergeRecordset(ByRef Node As Object, ByRef DYN As Object) 
		' Merge Recordset with existing Node
	End Sub
	Public SessionId As String
	Public DatabaseId As String
	Public SecureUser As String
	Public AppPath As String

	' ***************************************************************************************************
	'  * OpenNULL - return string or blank if null found in incoming string                             *
	' ***************************************************************************************************
	Public Function OpenNull(ByRef str_Renamed As Object) As String

		If IsDBNull(str_Renamed) Then
			OpenNull = ""
		Else
			OpenNull = str_Renamed
		End If

	End Function

	Public Sub XMLMergePairValues(ByRef Node As Object)

		' MergePairValues

	End Sub

    Enum THROTTLE_ENUM
        THROTTLE_LOWEST
        THROTTLE_LOW
        THROTTLE_MEDIUM
        THROTTLE_HIGH
        THROTTLE_ULTRA
    End Enum
    ''' <summary>
    ''' Shared counter for every THROTTLE_LOWEST caller.
    ''' </summary>
    Private lowestThrottleCalls As Integer

    Sub Loop_Throttle(Optional ByRef typ As THROTTLE_ENUM = THROTTLE_ENUM.THROTTLE_LOW, Optional ByRef wdtrefresh As Boolean = False)
        ' Controls looping to prevent CPU from going to 100%
        Select Case typ
            ' Yields and pumps messages only on every 10th call. It exits early, so wdtrefresh is
            ' ignored at this level.
            Case THROTTLE_ENUM.THROTTLE_LOWEST
                lowestThrottleCalls = lowestThrottleCalls + 1
                If lowestThrottleCalls Mod 10 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(0)
                    lowestThrottleCalls = 0
                    Exit Sub
                End If
                Exit Sub
            Case THROTTLE_ENUM.THROTTLE_LOW
                ' Sleep(0) only gives up the rest of the time slice; there is no fixed delay.
                Thread.Sleep(0)
            Case THROTTLE_ENUM.THROTTLE_MEDIUM
                ' Sleeps at least this many milliseconds, often longer because of the system timer
                ' resolution.
                Thread.Sleep(1)
            Case THROTTLE_ENUM.THROTTLE_HIGH
                Thread.Sleep(2)
            Case THROTTLE_ENUM.THROTTLE_ULTRA
                Thread.Sleep(3)
        End Select

        If wdtrefresh Then
            WDT_Refresh()
        End If
        ' Pending messages run here, so event handlers can re-enter the caller's loop.
        System.Windows.Forms.Application.DoEvents()
    End Sub


    Function WDT_Refresh() As Object ' Watchdog refresh
        WDT_Refresh = Nothing

    End Function

    ' SQLTalk
    Public sqldata As Short ' If Sqldata > 0, use SQL Server connection

    Public DB_ As Object ' When SQL server is active, return alternate connection obj
    Public DBc As Object ' Pass a SQL connection and do your job!
    ''' <summary>
    ''' With sqldata &gt; 0, opens a second connection once, copying DBc's timeouts, and reuses it
    ''' afterwards. Otherwise, or on any error, DBc is returned.
    ''' </summary>
    Public Function DB() As Object
        On Error GoTo L1
        If sqldata > 0 Then
            If DB_ Is Nothing Then
                ' State 0 is a closed ADO connection; no second connection is made from it.
                If DBc.State = 0 Then GoTo L1
                DB_ = CreateObject("ADODB.Connection")
                ' Uses the saved DBc_ConnectionString, not DBc's own, so it must be set before the
                ' first call.
                DB_.ConnectionString = DBc_ConnectionString
                DB_.connectiontimeout = DBc.connectiontimeout
                DB_.commandtimeout = DBc.commandtimeout
                DB_.Open()
                ' 2 is adUseServer, set after Open; it applies to recordsets opened on this
                ' connection later.
                DB_.CursorLocation = 2
            End If
            DB = DB_

            Exit Function
        End If
L1:
        ' A second connection that failed to open is dropped, so the next call tries again.
        If Err.Number <> 0 Then DB_ = Nothing
        DB = DBc

    End Function

    Public DBc_ConnectionString As String 'save and restore connection string between sessions

End Module
