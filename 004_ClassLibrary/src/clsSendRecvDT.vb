Imports System

Imports System.IO

Public Class clsSendRecvDT
    ''' <summary>
    ''' Received chunks keyed by SeqNo. SortedList keeps its keys in order, so GetAllBytes visits
    ''' the chunks in sequence order whatever order they arrived in.
    ''' </summary>
    Private m_sl As SortedList
    ''' <summary>
    ''' Length of the reassembled buffer. It is taken from the TotalSize of the chunk most recently
    ''' passed to Add.
    ''' </summary>
    Private m_TotBytes As Integer

    Public Sub New()
        m_sl = New SortedList()
    End Sub
#Region "Add Bytes"
    Public Sub Add(ByVal stData As mdlCommon.ByteData)
        Try
            ' TotalSize is stored before the list insert, so a chunk whose insert fails still sets
            ' the total.
            m_TotBytes = stData.TotalSize
            ' A SeqNo already in the list makes SortedList.Add throw. The error is logged and that
            ' chunk is not stored.
            m_sl.Add(stData.SeqNo, stData)
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
#End Region

#Region "Get Output"
    Public Function GetDT() As DataTable
        Try
            GetDT = bytes2dt(GetAllBytes())
        Catch ex As Exception
            ErrorLog(ex) : GetDT = Nothing
        End Try
    End Function

    Public Function GetDS() As DataSet
        Try
            GetDS = bytes2ds(GetAllBytes())
        Catch ex As Exception
            ErrorLog(ex) : GetDS = Nothing
        End Try
    End Function

    Private Function GetAllBytes() As Byte()
        Dim bytes As Byte(), iCount As Integer, dic As DictionaryEntry, oMsg As mdlCommon.ByteData
        Try
            ' ReDim to m_TotBytes - 1 gives exactly m_TotBytes elements. Example: chunks of 1000,
            ' 1000 and 500 bytes with TotalSize 2500 are copied to offsets 0, 1000 and 2000. With
            ' no chunks added, the array is empty.
            ReDim bytes(m_TotBytes - 1) : iCount = 0
            For Each dic In m_sl
                oMsg = CType(dic.Value, mdlCommon.ByteData)
                ' Only the first NoOfBytes of each Content are copied, so a larger Content buffer
                ' adds only its payload. If the payloads overrun m_TotBytes, Array.Copy throws and
                ' an empty array is returned.
                Array.Copy(oMsg.Content, 0, bytes, iCount, oMsg.NoOfBytes)
                iCount += oMsg.NoOfBytes
            Next

            GetAllBytes = bytes
        Catch ex As Exception
            ErrorLog(ex) : GetAllBytes = New Byte() {}
        End Try
    End Function
#End Region

#Region "DATATABLE"
    Public Function dt2bytes(ByVal dt As DataTable) As Byte()
        Dim oBF As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim oMS As New MemoryStream()

        Try
            ' The binary remoting format is set on the caller's table before writing, because the
            ' reading side (TableSurrogate) accepts only that format.
            dt.RemotingFormat = SerializationFormat.Binary
            oBF.Serialize(oMS, dt)
            Dim rgbyte As Byte() = oMS.ToArray()

            '''' COMPRESS DATA -----------------------START----------  
            Dim xMS As New MemoryStream()
            ' Raw deflate with no gzip header, so the bytes can only be read back by a
            ' DeflateStream, as bytes2dt and bytes2ds do.
            Dim zipStream As New IO.Compression.DeflateStream(xMS, IO.Compression.CompressionMode.Compress)
            Try
                zipStream.Write(rgbyte, 0, rgbyte.Length)
                zipStream.Flush()
                ' Close writes the final deflate block and also closes xMS. MemoryStream.ToArray
                ' still works on a closed stream, so the result is taken afterwards.
                zipStream.Close()
            Catch ex As Exception
                ErrorLog(ex)
            End Try
            '''' COMPRESS DATA -----------------------END----------  

            dt2bytes = xMS.ToArray
        Catch ex As Exception
            ErrorLog(ex) : dt2bytes = New Byte() {}
        Finally
            ' Runs on success and on failure, releasing the uncompressed serialisation buffer.
            oMS.Close() : oMS = Nothing : oBF = Nothing
        End Try
    End Function

    Public Function bytes2dt(ByVal bytes As Byte()) As DataTable
        Dim dt As New DataTable()
        Try
            Dim memstream As New MemoryStream(bytes)
            memstream.Seek(0, SeekOrigin.Begin)
            Dim objMemoryStream As MemoryStream
            ' leaveOpen is True, so closing zipStream does not close memstream.
            Dim zipStream As New IO.Compression.DeflateStream(memstream, IO.Compression.CompressionMode.Decompress, True)
            ' ReadFullStream returns Nothing when decompression fails, for example on bytes that
            ' are not deflate data. The fresh empty table is then returned.
            Dim xBytes = ReadFullStream(zipStream)
            zipStream.Flush()
            zipStream.Close()
            If Not IsNothing(xBytes) Then
                objMemoryStream = New MemoryStream(xBytes)
                objMemoryStream.Seek(0, SeekOrigin.Begin)
                dt.RemotingFormat = SerializationFormat.Binary
                Dim fmr As Runtime.Serialization.Formatters.Binary.BinaryFormatter = NewSafeFormatter(True)
                ' Deserialize returns Object, and VB converts it on assignment. Example: GetDT
                ' with no chunks passes an empty array, decompression yields zero bytes, and this
                ' test leaves the new empty table in place.
                If objMemoryStream.Length > 0 Then dt = fmr.Deserialize(objMemoryStream)
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        ' bytes2dt never returns Nothing. Any failure, including a type refused by TableBinder,
        ' yields the table created at the start, so failure looks like an empty table except in
        ' the error log.
        bytes2dt = dt
    End Function

    ''' <summary>
    ''' Reads until Read returns 0 and appends each block to ms, so the result is the whole
    ''' remaining stream. It returns Nothing if any read throws.
    ''' </summary>
    Private Function ReadFullStream(ByVal stream As IO.Stream) As Byte()
        Try
            Using ms As New MemoryStream
                Dim buffer(32768) As Byte
                While True
                    ' Read may fill less than the buffer, so only the count it returns is written.
                    Dim read As Integer = stream.Read(buffer, 0, buffer.Length)
                    If read <= 0 Then
                        Return ms.ToArray
                    End If
                    ms.Write(buffer, 0, read)
                End While
            End Using
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Return Nothing
    End Function
#End Region

#Region "Clear Memory"
    Public Sub Clear()
        Try
            ' Only the chunks are removed. m_TotBytes keeps its value until the next Add
            ' overwrites it.
            m_sl.Clear()
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
#End Region

#Region "DATASET"
    Public Function ds2bytes(ByVal ds As DataSet) As Byte()
        Dim oBF As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim oMS As New MemoryStream()

        Try
            ' As in dt2bytes, the binary format is required on the reading side by TableSurrogate.
            ds.RemotingFormat = SerializationFormat.Binary
            oBF.Serialize(oMS, ds)
            Dim rgbyte As Byte() = oMS.ToArray()

            '''' COMPRESS DATA -----------------------START----------  
            Dim xMS As New MemoryStream()
            Dim zipStream As New IO.Compression.DeflateStream(xMS, IO.Compression.CompressionMode.Compress)
            Try
                zipStream.Write(rgbyte, 0, rgbyte.Length)
                zipStream.Flush()
                zipStream.Close()
            Catch ex As Exception
                ErrorLog(ex)
            End Try
            '''' COMPRESS DATA -----------------------END----------  

            ds2bytes = xMS.ToArray
        Catch ex As Exception
            ErrorLog(ex) : ds2bytes = New Byte() {}
        Finally
            oMS.Close() : oMS = Nothing : oBF = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors bytes2dt for a DataSet. On any failure it returns the empty DataSet created here,
    ''' never Nothing.
    ''' </summary>
    Public Function bytes2ds(ByVal bytes As Byte()) As DataSet
        Dim ds As New DataSet()
        Try
            Dim memstream As New MemoryStream(bytes)
            memstream.Seek(0, SeekOrigin.Begin)
            Dim objMemoryStream As MemoryStream
            Dim zipStream As New IO.Compression.DeflateStream(memstream, IO.Compression.CompressionMode.Decompress, True)
            Dim xBytes = ReadFullStream(zipStream)
            zipStream.Flush()
            zipStream.Close()
            If Not IsNothing(xBytes) Then
                objMemoryStream = New MemoryStream(xBytes)
                objMemoryStream.Seek(0, SeekOrigin.Begin)
                ds.RemotingFormat = SerializationFormat.Binary
                Dim fmr As Runtime.Serialization.Formatters.Binary.BinaryFormatter = NewSafeFormatter(True)
                If objMemoryStream.Length > 0 Then ds = fmr.Deserialize(objMemoryStream)
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        bytes2ds = ds
    End Function
#End Region

#Region "Reading received bytes"
    ''' <summary>
    ''' The formatter for received bytes: TableBinder lets it make only the types that a table
    ''' holds, and TableSurrogate checks a DataTable's or DataSet's own data before the class reads
    ''' it. bSingleTable is False for the tables inside a DataSet, as the DataSet reads them.
    ''' </summary>
    Private Shared Function NewSafeFormatter(ByVal bSingleTable As Boolean) As Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim oContext As New Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.All, bSingleTable)
        Dim oSelector As New Runtime.Serialization.SurrogateSelector(), oSurrogate As New TableSurrogate()
        oSelector.AddSurrogate(GetType(DataTable), oContext, oSurrogate)
        oSelector.AddSurrogate(GetType(DataSet), oContext, oSurrogate)
        ' The binder is asked for each type named in the stream. A refused name throws
        ' SerializationException, which bytes2dt and bytes2ds catch and log.
        Return New Runtime.Serialization.Formatters.Binary.BinaryFormatter(oSelector, oContext) With {.Binder = New TableBinder()}
    End Function

    Private Class TableBinder
        Inherits Runtime.Serialization.SerializationBinder
        ' The types of mscorlib that a table's data holds besides the primitive ones.
        Private Shared ReadOnly m_aCoreTypes As String() = {"System.Version", "System.UnitySerializationHolder", "System.Collections.ArrayList", "System.Collections.BitArray", "System.Collections.Hashtable", "System.Guid", "System.DateTimeOffset"}

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' assemblyName is a full display name. Taking only its simple name makes the match
            ' ignore version, culture and key, so "System.Data, Version=…, Culture=neutral, …"
            ' becomes "System.Data".
            Dim sAssembly As String = New Reflection.AssemblyName(assemblyName).Name
            If sAssembly = "mscorlib" AndAlso Array.IndexOf(m_aCoreTypes, typeName) >= 0 Then Return GetType(Object).Assembly.GetType(typeName)
            ' GetType returns Nothing for a name not in System.Data, which falls through to the
            ' throw.
            Dim oType As Type = If(sAssembly = "System.Data", GetType(DataTable).Assembly.GetType(typeName), Nothing)
            ' Only types in these two namespaces pass, so a type from System.Data.Common, though
            ' in the same assembly, is refused.
            If oType IsNot Nothing AndAlso (oType.Namespace = "System.Data" OrElse oType.Namespace = "System.Data.SqlTypes") Then Return oType
            Throw New Runtime.Serialization.SerializationException("A received table may not hold " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' Refuses the Xml remoting format, whose schema may name any type. A DataSet reads its tables
    ''' with a formatter of its own, so they are read here first with the safe one.
    ''' </summary>
    Private Class TableSurrogate
        Implements Runtime.Serialization.ISerializationSurrogate

        Public Sub GetObjectData(ByVal obj As Object, ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializationSurrogate.GetObjectData
            ' NewSafeFormatter is only used to deserialise, so writing through this surrogate is
            ' not supported.
            Throw New NotSupportedException()
        End Sub

        Public Function SetObjectData(ByVal obj As Object, ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext, ByVal selector As Runtime.Serialization.ISurrogateSelector) As Object Implements Runtime.Serialization.ISerializationSurrogate.SetObjectData
            ' The key is built from the runtime type name, giving "DataTable.RemotingFormat" or
            ' "DataSet.RemotingFormat".
            If info.GetValue(obj.GetType().Name & ".RemotingFormat", GetType(SerializationFormat)) <> SerializationFormat.Binary Then
                Throw New Runtime.Serialization.SerializationException("Only the binary remoting format is read")
            End If
            If TypeOf obj Is DataSet Then
                ' Each table of a binary DataSet is a separate byte array under
                ' "DataSet.Tables_i". It is deserialised here with a new restricted formatter and
                ' then discarded, so a refused type or format throws before the DataSet
                ' constructor reads the tables itself.
                For i As Integer = 0 To info.GetInt32("DataSet.Tables.Count") - 1
                    NewSafeFormatter(False).Deserialize(New MemoryStream(CType(info.GetValue("DataSet.Tables_" & i, GetType(Byte())), Byte())))
                Next
            End If
            ' Runs the type's non-public (SerializationInfo, StreamingContext) constructor on the
            ' existing obj, so the object fills itself from info. Returning obj makes it the
            ' deserialised result.
            obj.GetType().GetConstructor(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {GetType(Runtime.Serialization.SerializationInfo), GetType(Runtime.Serialization.StreamingContext)}, Nothing).Invoke(obj, {info, context})
            Return obj
        End Function
    End Class
#End Region
End Class
