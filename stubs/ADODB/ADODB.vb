'=======================================================================
' STAND-IN for ADO (ADODB), a COM library that can't be had here. It holds only the members that
' CRFncAccessoDados calls and hands every statement on to PostgreSQL through Npgsql.
'=======================================================================
Imports Npgsql

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum CursorLocationEnum
    adUseServer = 2
    adUseClient = 3
End Enum

Public Enum CursorTypeEnum
    adOpenForwardOnly = 0
End Enum

Public Class Connection
    Public ConnectionTimeout As Integer = 15
    Public CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Private mCnx As NpgsqlConnection

    Public ReadOnly Property State() As ObjectStateEnum
        Get
            If mCnx IsNot Nothing AndAlso mCnx.State = Data.ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
            Return ObjectStateEnum.adStateClosed
        End Get
    End Property

    ' ConnectionString is in Npgsql's form. Pooling is off, so Close ends the session on the server.
    Public Sub Open(ByVal ConnectionString As String)
        Dim oBuilder As New NpgsqlConnectionStringBuilder(ConnectionString) With {.Timeout = ConnectionTimeout, .Pooling = False}
        mCnx = New NpgsqlConnection(oBuilder.ConnectionString)
        mCnx.Open()
    End Sub

    ' Every row is read at once, as a client-side cursor would.
    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing,
                            Optional ByVal Options As Integer = -1) As Recordset
        Using oCmd As New NpgsqlCommand(CommandText, mCnx), oReader As NpgsqlDataReader = oCmd.ExecuteReader()
            Execute = New Recordset(oReader)
            RecordsAffected = oReader.RecordsAffected
        End Using
    End Function

    Public Sub Close()
        mCnx.Close()
    End Sub
End Class

Public Class Recordset
    Private ReadOnly mNomes As New List(Of String)
    Friend ReadOnly mLinhas As New List(Of Object())
    Friend mPos As Integer

    Friend Sub New(ByVal oReader As NpgsqlDataReader)
        For i As Integer = 0 To oReader.FieldCount - 1
            mNomes.Add(LCase(oReader.GetName(i)))
        Next
        While oReader.Read()
            Dim aValores(oReader.FieldCount - 1) As Object
            oReader.GetValues(aValores)
            For i As Integer = 0 To aValores.Length - 1
                ' A date column comes as DateOnly from Npgsql; ADO gives a Date.
                If TypeOf aValores(i) Is DateOnly Then aValores(i) = CType(aValores(i), DateOnly).ToDateTime(TimeOnly.MinValue)
            Next
            mLinhas.Add(aValores)
        End While
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            Return mPos >= mLinhas.Count
        End Get
    End Property

    ' Index is a 0-based position or a field name, whatever its case.
    Public ReadOnly Property Fields(ByVal Index As Object) As Field
        Get
            If TypeOf Index Is String Then Index = mNomes.IndexOf(LCase(Index))
            Return New Field(Me, Index)
        End Get
    End Property

    Public Sub MoveNext()
        mPos += 1
    End Sub

    Public Sub Close()
        mLinhas.Clear()
    End Sub
End Class

' A Field reads the current row of its Recordset, so one taken before a loop follows MoveNext.
Public Class Field
    Private ReadOnly mRs As Recordset
    Private ReadOnly mOrdinal As Integer

    Friend Sub New(ByVal oRs As Recordset, ByVal nOrdinal As Integer)
        mRs = oRs
        mOrdinal = nOrdinal
    End Sub

    Public ReadOnly Property Value() As Object
        Get
            Return mRs.mLinhas(mRs.mPos)(mOrdinal)
        End Get
    End Property
End Class
