' Stand-in for the host's connection and data objects, over PostgreSQL in place of the host's
' SQL Server database (see schema.sql and pgstart.sh).
Imports Npgsql

Namespace SAFTypeLibNET
    Public Class PgSAFConnect
        Implements ISAFConnect

        ' The one setting: SAF_PG_CONNECTION, else the database that pgstart.sh starts on this machine.
        Public Shared ReadOnly Property ConnectionString As String = If(Environment.GetEnvironmentVariable("SAF_PG_CONNECTION"), "Host=localhost;Username=postgres;Database=safvd")

        Public Sub New(ByVal UserID As Integer)
            Me.UserID = UserID
        End Sub

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID

        Public ReadOnly Property Parent As ISAFConnect Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        ' The user's option from safoption, else DefaultValue; AllUsers is not read.
        Public Function GetOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal AllUsers As Boolean) As Object Implements ISAFConnect.GetOption
            Dim Rows = Query("select value from safoption where userid=@p0 and section=@p1 and name=@p2", UserID, Section, Name)
            Return If(Rows.EOF, DefaultValue, Rows.Field("value"))
        End Function

        Public Function InitObject(ByVal SQL As String, ByVal Option1 As String, ByVal Option2 As String, ByVal Option3 As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFConnect.InitObject
            Return Query(SQL)
        End Function

        ' Runs SQL with @p0, @p1, ... from Values and holds all its rows; a NULL gives its column
        ' type's empty value ("" for text, 0 for numbers).
        Public Function Query(ByVal SQL As String, ByVal ParamArray Values() As Object) As SAFRowsObject
            Query = New SAFRowsObject(Me, "")
            Using Connection As New NpgsqlConnection(ConnectionString), Command As New NpgsqlCommand(SQL, Connection)
                For i = 0 To UBound(Values)
                    Command.Parameters.AddWithValue("p" & i, Values(i))
                Next
                Connection.Open()
                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i = 0 To Reader.FieldCount - 1
                            Dim Type = Reader.GetFieldType(i)
                            Row(Reader.GetName(i)) = If(Not Reader.IsDBNull(i), Reader.GetValue(i), If(Type Is GetType(String), "", If(Type.IsValueType, Activator.CreateInstance(Type), Nothing)))
                        Next
                        Query.Rows.Add(Row)
                    End While
                End Using
            End Using
        End Function
    End Class

    ' The rows of a query; with Field set, the parameters object of a report that the host fills.
    Public Class SAFRowsObject
        Implements ISAFObject

        Public ReadOnly Rows As New List(Of Dictionary(Of String, Object))
        Private Position As Integer

        Public Sub New(ByVal SAFConnect As ISAFConnect, ByVal SAFType As String)
            Me.SAFConnect = SAFConnect
            Me.SAFType = SAFType
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType

        ' Any case of the column name; a name not held reads as Nothing, so an unset date is 1/1/0001.
        Public Property Field(ByVal Name As String) As Object Implements ISAFObject.Field
            Get
                Dim Value As Object = Nothing
                If Not EOF Then Rows(Position).TryGetValue(Name, Value)
                Return Value
            End Get
            Set(ByVal Value As Object)
                If Rows.Count = 0 Then Rows.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
                Rows(Position)(Name) = Value
            End Set
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            Position = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            Position += 1
        End Sub
    End Class
End Namespace
