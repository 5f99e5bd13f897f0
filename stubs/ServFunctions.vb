' Stand-in for the host's service functions (Mellaria.SAF.ServFunctions.SAFServFunctions), which
' cannot be had here: the module functions that the plug-in in src/ calls, working on the host
' stand-in (SAFHost/) and on plain files.
Imports System.Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>The language of the plug-in's messages (3 English, 4 Estonian, 5 the third).</summary>
        Public SAFLang As SAFLanguageEnum = SAFLanguageEnum.SAFEstLang

        Public Enum ReadMode
            apeNormalMode = 0
            ReadTextMode = 0
            apeReportMode = 1
            ReadBinaryMode = 1
        End Enum

        ''' <summary>Writes a field's value to a file: bytes in report mode, text otherwise.</summary>
        Public Function Bin2File(FileName As String, Data As Object, Optional Mode As ReadMode = ReadMode.apeNormalMode) As Boolean
            If Mode = ReadMode.apeReportMode Then
                File.WriteAllBytes(FileName, If(IsDBNull(Data) OrElse Data Is Nothing, New Byte() {}, CType(Data, Byte())))
            Else
                File.WriteAllText(FileName, If(IsDBNull(Data), "", Convert.ToString(Data)), Encoding.UTF8)
            End If
            Return True
        End Function

        ''' <summary>Reads a file as bytes or text; Nothing when it is missing.</summary>
        Public Function File2Bin(FileName As String, Optional Mode As ReadMode = ReadMode.ReadTextMode) As Object
            If Not File.Exists(FileName) Then Return Nothing
            If Mode = ReadMode.ReadBinaryMode Then Return File.ReadAllBytes(FileName)
            Return File.ReadAllText(FileName, Encoding.UTF8)
        End Function

        ''' <summary>A SQL date literal of the value.</summary>
        Public Function SQLDate(Value As Object, WithTime As Boolean, Quoted As Boolean) As String
            Dim d As Date = CDate(Value)
            Dim s As String = If(WithTime, d.ToString("yyyy-MM-dd HH:mm:ss"), d.ToString("yyyy-MM-dd"))
            Return If(Quoted, "'" & s & "'", s)
        End Function

        ''' <summary>A parameter's value, Nothing when it is not set; Section names a group of values.</summary>
        Public Property ParamsValue(Params As ISAFParams, Key As String, Optional Section As String = "") As Object
            Get
                Dim v As Object = Nothing
                CType(Params, SAFParams).Values.TryGetValue(ParamsKey(Key, Section), v)
                Return v
            End Get
            Set(value As Object)
                CType(Params, SAFParams).Values(ParamsKey(Key, Section)) = value
            End Set
        End Property

        Private Function ParamsKey(Key As String, Section As String) As String
            Return If(String.IsNullOrEmpty(Section), Key, Key & "." & Section)
        End Function

        Public Function CreateParams() As ISAFParams
            Return New SAFParams()
        End Function

        ''' <summary>The folder for temporary files, ending in a backslash as the plug-in expects.</summary>
        Public Function GetSAFTempPath() As String
            Return Path.GetTempPath().TrimEnd("/"c, "\"c) & "\"
        End Function

        ''' <summary>Whether the type is a register (Kind R in the host's type table).</summary>
        Public Function isRegister(SAFConnect As ISAFConnect, Optional Unused As Object = Nothing, Optional SAFType As String = "") As Boolean
            Return TypeKind(SAFConnect, SAFType) = "R"
        End Function

        ''' <summary>Whether the type is a document (Kind D in the host's type table).</summary>
        Public Function isDocument(SAFConnect As ISAFConnect, Optional Unused As Object = Nothing, Optional SAFType As String = "") As Boolean
            Return TypeKind(SAFConnect, SAFType) = "D"
        End Function

        Private Function TypeKind(conn As ISAFConnect, type As String) As String
            Dim server = If(conn Is Nothing, Nothing, TryCast(conn.Parent, SAFHost.SAFServer))
            Return If(server Is Nothing OrElse String.IsNullOrEmpty(type), "", server.TypeKind(type))
        End Function

        ''' <summary>A condition's argument (record IDs, separated by commas) as the codes (DXCode) of
        ''' the records that the row object's field links to. Anything else comes back unchanged.</summary>
        Public Function QueryIDToCode(FieldName As String, Condition As String, Argument As String, RowObject As ISAFObject, ListType As String) As Object
            Return ConvertArgument(FieldName, Argument, RowObject, "ID", "DXCode")
        End Function

        ''' <summary>The reverse of QueryIDToCode: codes back to the IDs of this database's records.</summary>
        Public Function QueryCodeToID(FieldName As String, Condition As String, Argument As String, RowObject As ISAFObject, ListType As String) As Object
            Return ConvertArgument(FieldName, Argument, RowObject, "DXCode", "ID")
        End Function

        Private Function ConvertArgument(fieldName As String, argument As String, row As ISAFObject, fromColumn As String, toColumn As String) As Object
            If row Is Nothing OrElse String.IsNullOrEmpty(argument) OrElse String.IsNullOrEmpty(fieldName) Then Return argument
            Dim server = TryCast(row.SAFConnect.Parent, SAFHost.SAFServer)
            ' The field is the link itself or its foreign key ID<Name>.
            Dim fs = row.Fields, target = ""
            For Each name In {fieldName, If(fieldName.StartsWith("ID", StringComparison.OrdinalIgnoreCase), fieldName.Substring(2), "")}
                If target = "" AndAlso fs.Exists(name) AndAlso fs(name).FType = SAFDataType.FTProxy Then target = fs(name).LinkObject
            Next
            If server Is Nothing OrElse target = "" Then Return argument
            Dim parts = argument.Split(","c)
            For i = 0 To parts.Length - 1
                Dim v = server.Lookup(target, fromColumn, parts(i).Trim(), toColumn)
                If v IsNot Nothing Then parts(i) = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
            Next
            Return String.Join(",", parts)
        End Function

    End Module

End Namespace
