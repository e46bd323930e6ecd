Imports System.Data.SqlClient

''' <summary>
''' Holds all the database-related objects and functions/methods.
''' </summary>
Public NotInheritable Class Database

    ''' <summary>
    ''' Holds all the SQL-Server-related objects and functions/methods.
    ''' </summary>
    Public NotInheritable Class SqlServer
        ''' <summary>
        ''' Plain description of one stored procedure parameter; GetDataTableSP copies each field
        ''' into a new SqlParameter. Output values are set on that SqlParameter only and are never
        ''' copied back here.
        ''' </summary>
        Public Structure ParameterInfoStructure
            Dim ParameterName As String
            Dim ParameterDbType As DbType
            Dim ParameterValue As Object
            Dim ParameterSize As Integer
            Dim ParameterDirection As ParameterDirection
        End Structure

        ''' <summary>
        ''' This will execute the specified stored procedure passing all the passed in parameters, and insert the data or values into the specified table.
        ''' </summary>
        ''' <param name="CnnString">The connection string to the database.</param>
        ''' <param name="StoredProc">The name of the stored procedure.</param>
        ''' <param name="parameterInfo">The list of the parameters used for executing the stored procedure.</param>
        ''' <returns>The first cell's value of the first row of the table.</returns>
        Public Shared Function GetDataValueSP(ByVal CnnString As String, ByVal StoredProc As String, ByVal ParamArray parameterInfo() As ParameterInfoStructure) As Object

            ' Returns Nothing when there are no rows or anything fails. A database NULL in the
            ' first cell comes back as DBNull.Value, so callers check for both.
            Dim data As Object = Nothing

            Dim theData As DataTable = Nothing

            Try
                theData = GetDataTableSP(CnnString, StoredProc, parameterInfo)

                If Not IsNothing(theData) AndAlso theData.Rows.Count > 0 Then
                    data = theData.Rows(0).Item(0)
                End If

            Catch ex As Exception
            End Try

            Return data

        End Function    '  GetDataValueSP()

        ''' <summary>
        ''' This will execute the specified stored procedure passing all the passed in parameters, and insert the data into the table.
        ''' </summary>
        ''' <param name="CnnString">The connection string to the database.</param>
        ''' <param name="StoredProc">The name of the stored procedure.</param>
        ''' <returns>A DataTable filled with the data returned by the stored procedure.</returns>
        ''' <remarks>It opens a connection, creates a new DataTable and populates it with the data from the stored procedure then closes the connection.</remarks>
        Public Shared Function GetDataTableSP(ByVal CnnString As String, ByVal StoredProc As String, ByVal ParamArray parameterInfo() As ParameterInfoStructure) As DataTable

            Dim cnnSp As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim daFillTable As SqlDataAdapter = Nothing
            Dim paramSp As SqlParameter = Nothing

            Dim i As Integer = 0
            Dim dtReturnTable As DataTable = Nothing

            Try
                cnnSp = New SqlConnection
                cnnSp.ConnectionString = CnnString

                ' The internet check is a web request, not a database test, so a database
                ' reachable without that site still fails here. It runs before opening the
                ' connection and again before Fill, so each call makes two requests.
                If Not Helpers.ConnectionAvailable() Then
                    Helpers.DisplayNoConnectionMessage()
                    ' Thrown after the message so callers get an exception rather than an empty
                    ' table.
                    Throw New Exception

                Else
                    cnnSp.Open()
                    cmd = New SqlCommand
                    cmd.Connection = cnnSp
                    cmd.CommandText = StoredProc
                    ' With StoredProcedure, CommandText is only the procedure name, and SqlClient
                    ' matches parameters by name rather than order.
                    cmd.CommandType = CommandType.StoredProcedure

                    If Not IsNothing(parameterInfo) AndAlso parameterInfo.Length > 0 Then
                        For i = 0 To UBound(parameterInfo)
                            'Add parameters to the list of parameters used w/ the stored procedure
                            paramSp = cmd.CreateParameter
                            paramSp.ParameterName = parameterInfo(i).ParameterName
                            paramSp.Size = parameterInfo(i).ParameterSize
                            paramSp.DbType = parameterInfo(i).ParameterDbType
                            paramSp.Value = parameterInfo(i).ParameterValue
                            paramSp.Direction = parameterInfo(i).ParameterDirection
                            cmd.Parameters.Add(paramSp)
                        Next    'i
                    End If

                    daFillTable = New SqlDataAdapter
                    daFillTable.SelectCommand = cmd

                    dtReturnTable = New DataTable

                    If Not Helpers.ConnectionAvailable() Then
                        Helpers.DisplayNoConnectionMessage()
                        Throw New Exception

                    Else
                        ' Fill leaves the already open connection open, so it is closed explicitly
                        ' below. The command keeps the default 30-second timeout.
                        daFillTable.Fill(dtReturnTable)

                        ' Reset the values so they don't end up getting used again later...
                        cmd = Nothing
                        daFillTable = Nothing

                        cnnSp.Close()
                        Return dtReturnTable

                    End If

                End If

            Catch x As SqlClient.SqlException
                Throw x
            Catch ex As Exception
                Throw ex
            Finally
                daFillTable = Nothing
                paramSp = Nothing
                cmd = Nothing
                If Not IsNothing(cnnSp) Then cnnSp.Close()
                cnnSp = Nothing
            End Try

        End Function    '  GetDataTableSP()

        ''' <summary>
        ''' Copies the arguments into the same-named fields of a new ParameterInfoStructure for
        ''' GetDataTableSP. Size comes before value in this argument list.
        ''' </summary>
        Public Shared Function CreateParam(ByVal parameterName As String, ByVal parameterDbType As DbType, ByVal parameterSize As Integer, ByVal parameterValue As Object, ByVal parameterDirection As ParameterDirection, Optional ByVal parameterVbType As TypeCode = Nothing) As ParameterInfoStructure

            Try
                ' Set specs
                CreateParam.ParameterName = parameterName
                CreateParam.ParameterSize = parameterSize
                CreateParam.ParameterDbType = parameterDbType
                CreateParam.ParameterDirection = parameterDirection
                CreateParam.ParameterValue = parameterValue

            Catch ex As Exception
                CreateParam = New ParameterInfoStructure
            End Try

        End Function    '  CreateParam()

    End Class   '  SqlServer

End Class   '  Database
