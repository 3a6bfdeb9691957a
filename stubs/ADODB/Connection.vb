Imports System.Data.Common
Imports System.Runtime.InteropServices
''' <summary>
''' Stand-in for ADO's COM class ADODB.Connection, which can't be had off Windows: only the members
''' that 002_Addr50's Stubs.DB() uses. Open hands on to the ADO.NET provider for SQLite that Mono
''' ships (Mono.Data.Sqlite), so ConnectionString is an SQLite one, such as "Data Source=app.db".
''' </summary>
<ProgId("ADODB.Connection")>
Public Class Connection
    Private m_connection As DbConnection

    Public Property ConnectionString As String
    Public Property ConnectionTimeout As Integer = 15
    Public Property CommandTimeout As Integer = 30
    ''' <summary>
    ''' 2 is adUseServer, 3 adUseClient; kept for the recordsets the caller opens later.
    ''' </summary>
    Public Property CursorLocation As Integer = 2

    ''' <summary>
    ''' 1 (adStateOpen) while the connection is open, else 0 (adStateClosed).
    ''' </summary>
    Public ReadOnly Property State As Integer
        Get
            Return If(m_connection IsNot Nothing AndAlso m_connection.State = ConnectionState.Open, 1, 0)
        End Get
    End Property

    Public Sub Open()
        m_connection = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
        m_connection.ConnectionString = ConnectionString
        m_connection.Open()
    End Sub
End Class
