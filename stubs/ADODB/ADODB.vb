''' <summary>
''' Stand-in for ADO (ADODB, a Windows COM library that can't be had here): only the members
''' Patient2XML calls, handing on to System.Data.SqlClient.
''' </summary>
Public Enum CursorTypeEnum
    adOpenDynamic = 2
End Enum

Public Enum LockTypeEnum
    adLockOptimistic = 3
End Enum

Public Enum PersistFormatEnum
    adPersistXML = 1
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Class Connection
    Friend cn As SqlConnection

    ''' <summary>
    ''' "File Name=x.udl;": the connection string is the .udl file's OLE DB line, less the keys
    ''' SqlClient doesn't know (Provider and other OLE DB-only ones). Without pooling, Close ends the
    ''' session, and with it its # tables.
    ''' </summary>
    Public Sub Open(cs As String)
        Dim udl As New DbConnectionStringBuilder With {.ConnectionString = cs}
        Dim oledb As New DbConnectionStringBuilder
        For Each line In IO.File.ReadAllLines(udl("File Name"))
            If line.Contains("=") AndAlso Not line.StartsWith(";") Then oledb.ConnectionString = line
        Next
        Dim sql As New SqlConnectionStringBuilder With {.Pooling = False}
        For Each key As String In oledb.Keys
            Try
                sql(key) = oledb(key)
            Catch ex As ArgumentException
            End Try
        Next
        cn = New SqlConnection(sql.ConnectionString)
        cn.Open()
    End Sub

    ''' <summary>
    ''' A Sub that returns nothing here, whereas ADO's Connection.Execute returns a Recordset.
    ''' </summary>
    Public Sub Execute(sql As String)
        Using cmd As New SqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Close()
        cn.Close()
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(cn IsNot Nothing AndAlso cn.State = Data.ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property
End Class

''' <summary>
''' Only Value here, whereas ADO's Field also has Name, Type, ActualSize and more.
''' </summary>
Public Class Field
    Public Value As Object
End Class

''' <summary>
''' There is no EOF, MoveNext or other navigation, unlike ADO's Recordset.
''' </summary>
Public Class Recordset
    Private names As String(), types As Type(), rows As New List(Of Object())

    ''' <summary>
    ''' Reads all rows at once; cursor and lock types are taken as given.
    ''' </summary>
    Public Sub Open(sql As String, con As Connection, cursor As CursorTypeEnum, lock As LockTypeEnum)
        Using cmd As New SqlCommand(sql, con.cn), rd = cmd.ExecuteReader()
            ReDim names(rd.FieldCount - 1), types(rd.FieldCount - 1)
            For i = 0 To rd.FieldCount - 1
                names(i) = rd.GetName(i)
                types(i) = rd.GetFieldType(i)
            Next
            While rd.Read()
                Dim row(rd.FieldCount - 1) As Object
                rd.GetValues(row)
                rows.Add(row)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' The value in the first row.
    ''' </summary>
    Public ReadOnly Property Fields(name As String) As Field
        Get
            ' Takes only a name, whereas ADO's Fields also accepts an ordinal.
            Return New Field With {.Value = rows(0)(Array.FindIndex(names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)))}
        End Get
    End Property

    ''' <summary>
    ''' ADO's persisted-recordset XML: the schema with each column's name and type, then one z:row
    ''' per row with its values as attributes, NULLs left out. Like ADO, fails where path exists.
    ''' </summary>
    Public Sub Save(path As String, format As PersistFormatEnum)
        Using fs As New IO.FileStream(path, IO.FileMode.CreateNew), w = XmlWriter.Create(fs, New XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True, .Encoding = New Text.UTF8Encoding(False)})
            Const RS = "urn:schemas-microsoft-com:rowset"
            w.WriteStartElement("xml")
            w.WriteAttributeString("xmlns", "s", Nothing, "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882")
            w.WriteAttributeString("xmlns", "dt", Nothing, "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882")
            w.WriteAttributeString("xmlns", "rs", Nothing, RS)
            w.WriteAttributeString("xmlns", "z", Nothing, "#RowsetSchema")
            w.WriteStartElement("s", "Schema", Nothing)
            w.WriteAttributeString("id", "RowsetSchema")
            w.WriteStartElement("s", "ElementType", Nothing)
            w.WriteAttributeString("name", "row")
            w.WriteAttributeString("content", "eltOnly")
            For i = 0 To names.Length - 1
                w.WriteStartElement("s", "AttributeType", Nothing)
                w.WriteAttributeString("name", XmlConvert.EncodeLocalName(names(i)))
                w.WriteAttributeString("rs", "number", Nothing, (i + 1).ToString())
                w.WriteStartElement("s", "datatype", Nothing)
                w.WriteAttributeString("dt", "type", Nothing, DataType(types(i)))
                w.WriteEndElement()
                w.WriteEndElement()
            Next
            w.WriteStartElement("s", "extends", Nothing)
            w.WriteAttributeString("type", "rs:rowbase")
            w.WriteEndElement()
            w.WriteEndElement()
            w.WriteEndElement()
            w.WriteStartElement("rs", "data", Nothing)
            For Each row In rows
                w.WriteStartElement("z", "row", Nothing)
                For i = 0 To names.Length - 1
                    If Not IsDBNull(row(i)) Then w.WriteAttributeString(XmlConvert.EncodeLocalName(names(i)), Text(row(i)))
                Next
                w.WriteEndElement()
            Next
            w.WriteEndElement()
            w.WriteEndElement()
        End Using
    End Sub

    Private Shared Function DataType(t As Type) As String
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean : Return "boolean"
            Case TypeCode.Byte : Return "ui1"
            Case TypeCode.Int16 : Return "i2"
            Case TypeCode.Int32 : Return "int"
            Case TypeCode.Int64 : Return "i8"
            Case TypeCode.Single : Return "r4"
            Case TypeCode.Double : Return "float"
            Case TypeCode.Decimal : Return "number"
            Case TypeCode.DateTime : Return "dateTime"
        End Select
        If t Is GetType(Guid) Then Return "uuid"
        If t Is GetType(Byte()) Then Return "bin.hex"
        Return "string"
    End Function

    Private Shared Function Text(v As Object) As String
        If TypeOf v Is DateTime Then Return CType(v, DateTime).ToString("yyyy-MM-ddTHH:mm:ss")
        If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Sub Close()
        rows.Clear()
    End Sub
End Class
