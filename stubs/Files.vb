' Part of the stand-in for the xBIM toolkit, which no package registry here serves: saving and opening
' IFC2x3 files in the STEP physical file format (ISO 10303-21).
Namespace Xbim.Ifc
    Partial Public Class IfcStore
        ''' <summary> Reads an IFC2x3 STEP file into a new model with the file's labels. </summary>
        Public Shared Function Open(fileName As String) As IfcStore
            Dim store As New IfcStore
            ' This stub reads STEP text only, and Read throws NotSupportedException for any schema
            ' but IFC2X3, whereas xBIM's IfcStore.Open also opens IFC4 models and ifcXML or ifcZIP
            ' files.
            StepFile.Read(store, System.IO.File.ReadAllText(fileName))
            store.FileName = fileName
            Return store
        End Function

        ''' <summary> Writes the model as an IFC2x3 STEP file, every entity in label order. </summary>
        Public Sub SaveAs(fileName As String, storageType As StorageType, Optional progress As Object = Nothing)
            ' This stub ignores storageType and progress and always writes ASCII STEP text,
            ' whereas xBIM's SaveAs picks the format, such as ifcXML or ifcZIP, from the storage
            ' type.
            System.IO.File.WriteAllText(fileName, StepFile.Write(Me, fileName), Encoding.ASCII)
            Me.FileName = fileName
        End Sub
    End Class

    ''' <summary> One reader and one writer for every entity, through its StepAttributes declaration. </summary>
    Friend NotInheritable Class StepFile
        Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
        Private Shared m_EntityTypes As Dictionary(Of String, Type)

        Friend Shared Function AttributeNames(entityType As Type) As String()
            Return entityType.GetCustomAttribute(Of StepAttributesAttribute)(False).Names
        End Function

        ''' <summary> False for a position that the stand-in does not model ("-") or that is derived ("*"). </summary>
        Friend Shared Function IsModelled(name As String) As Boolean
            Return name <> "-" AndAlso name <> "*"
        End Function

        Private Shared Function EntityTypes() As Dictionary(Of String, Type)
            If m_EntityTypes Is Nothing Then
                m_EntityTypes = GetType(StepFile).Assembly.GetTypes().Where(Function(t) Not t.IsAbstract AndAlso t.GetCustomAttribute(Of StepAttributesAttribute)(False) IsNot Nothing).
                    ToDictionary(Function(t) t.Name.ToUpperInvariant)
            End If
            Return m_EntityTypes
        End Function

#Region "Writing"
        Friend Shared Function Write(store As IfcStore, fileName As String) As String
            Dim c = If(store.Credentials, New XbimEditorCredentials)
            Dim text As New StringBuilder
            text.AppendLine("ISO-10303-21;").AppendLine("HEADER;")
            text.AppendLine("FILE_DESCRIPTION(('ViewDefinition [CoordinationView]'),'2;1');")
            text.AppendLine(String.Format("FILE_NAME({0},{1},({2}),({3}),{4},{5},'');", Quote(System.IO.Path.GetFileName(fileName)),
                                          Quote(DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", Invariant)), Quote(Trim(c.EditorsGivenName & " " & c.EditorsFamilyName)),
                                          Quote(c.EditorsOrganisationName), Quote(c.ApplicationDevelopersName), Quote(Trim(c.ApplicationFullName & " " & c.ApplicationVersion))))
            text.AppendLine("FILE_SCHEMA(('IFC2X3'));").AppendLine("ENDSEC;").AppendLine("DATA;")
            For Each entity In store.Instances.Items
                Dim type = entity.GetType()
                ' Positions marked "-" are written as $ here and skipped when read, so those
                ' attributes do not survive a save and reopen in this stub, whereas xBIM keeps
                ' every attribute of the schema.
                Dim values = AttributeNames(type).Select(Function(name) If(IsModelled(name), FormatAttribute(type.GetProperty(name), entity), If(name = "*", "*", "$")))
                text.Append("#"c).Append(entity.EntityLabel).Append("="c).Append(type.Name.ToUpperInvariant).Append("("c).Append(String.Join(",", values)).AppendLine(");")
            Next
            text.AppendLine("ENDSEC;").AppendLine("END-ISO-10303-21;")
            Return text.ToString
        End Function

        Private Shared Function FormatAttribute(prop As PropertyInfo, entity As PersistEntity) As String
            Dim declared = prop.PropertyType
            If declared.IsGenericType AndAlso declared.GetGenericTypeDefinition Is GetType(List(Of)) Then declared = declared.GetGenericArguments(0)
            Return FormatValue(prop.GetValue(entity), declared.IsInterface AndAlso GetType(IfcValue).IsAssignableFrom(declared))
        End Function

        ''' <summary> A value of a select (typed) is written with its type, as IFCLABEL('x'). </summary>
        Private Shared Function FormatValue(value As Object, typed As Boolean) As String
            If value Is Nothing OrElse (TypeOf value Is IfcGloballyUniqueId AndAlso CType(value, IfcGloballyUniqueId).Value Is Nothing) Then Return "$"
            If TypeOf value Is PersistEntity Then Return "#" & CType(value, PersistEntity).EntityLabel
            If TypeOf value Is StepValue Then Return CType(value, StepValue).TypeName & "(" & CType(value, StepValue).Raw & ")"
            If TypeOf value Is Collections.IList Then Return "(" & String.Join(",", CType(value, Collections.IList).Cast(Of Object).Where(Function(v) v IsNot Nothing).Select(Function(v) FormatValue(v, typed))) & ")"
            Dim result As String
            Select Case True
                Case TypeOf value Is Boolean
                    Return If(CBool(value), ".T.", ".F.")
                Case TypeOf value Is [Enum]
                    Return "." & value.ToString & "."
                Case TypeOf value Is Double
                    Return Real(CDbl(value))
                Case TypeOf value Is Integer
                    Return CInt(value).ToString(Invariant)
                Case TypeOf value Is IfcPositiveLengthMeasure
                    Return Real(CType(value, IfcPositiveLengthMeasure).Value)
                Case TypeOf value Is IfcParameterValue
                    result = Real(CType(value, IfcParameterValue).Value)
                Case Else
                    result = Quote(value.ToString)
            End Select
            Return If(typed, value.GetType().Name.ToUpperInvariant & "(" & result & ")", result)
        End Function

        ''' <summary> Reals always carry a decimal point: 0., 2.5, 1.E-05. </summary>
        Private Shared Function Real(value As Double) As String
            Dim text = value.ToString("R", Invariant)
            Dim exponent = text.IndexOf("E"c)
            Dim mantissa = If(exponent < 0, text, text.Substring(0, exponent))
            If Not mantissa.Contains(".") Then mantissa &= "."
            Return mantissa & If(exponent < 0, "", text.Substring(exponent))
        End Function

        ''' <summary> Quotes doubled, backslashes doubled, characters outside printable ASCII as \X2\hhhh\X0\. </summary>
        Private Shared Function Quote(value As String) As String
            Dim text As New StringBuilder("'")
            Dim i = 0
            While i < If(value, "").Length
                Dim ch = value(i)
                If AscW(ch) < 32 OrElse AscW(ch) > 126 Then
                    text.Append("\X2\")
                    While i < value.Length AndAlso (AscW(value(i)) < 32 OrElse AscW(value(i)) > 126)
                        text.Append(AscW(value(i)).ToString("X4"))
                        i += 1
                    End While
                    text.Append("\X0\")
                    Continue While
                End If
                text.Append(If(ch = "'"c, "''", If(ch = "\"c, "\\", ch.ToString)))
                i += 1
            End While
            Return text.Append("'"c).ToString
        End Function
#End Region

#Region "Reading"
        Private Class Ref
            Public Label As Integer
        End Class

        Private Class EnumValue
            Public Name As String
        End Class

        Private Class Number
            Public Text As String
        End Class

        Private Class Typed
            Public TypeName As String
            Public Value As Object
            Public Raw As String
        End Class

        ''' <summary> Reads the records of a STEP file: header first, then the DATA section. </summary>
        Private Class Parser
            Private ReadOnly m_Text As String
            Private m_Pos As Integer

            Public Sub New(text As String)
                m_Text = text
            End Sub

            Private Sub SkipBlanks()
                Do
                    While m_Pos < m_Text.Length AndAlso Char.IsWhiteSpace(m_Text(m_Pos))
                        m_Pos += 1
                    End While
                    If String.CompareOrdinal(m_Text, m_Pos, "/*", 0, 2) <> 0 Then Exit Do
                    Dim close = m_Text.IndexOf("*/", m_Pos + 2, StringComparison.Ordinal)
                    m_Pos = If(close < 0, m_Text.Length, close + 2)
                Loop
            End Sub

            Private Function Peek() As Char
                SkipBlanks()
                If m_Pos >= m_Text.Length Then Throw New FormatException("Unexpected end of the STEP file.")
                Return m_Text(m_Pos)
            End Function

            Private Sub Expect(ch As Char)
                If Peek() <> ch Then Throw New FormatException("'" & ch & "' expected at character " & m_Pos & " of the STEP file.")
                m_Pos += 1
            End Sub

            ''' <summary> A keyword, enum name or label; with number, also the signs, points and exponents of a real. </summary>
            Private Function Word(Optional number As Boolean = False) As String
                Dim start = m_Pos
                While m_Pos < m_Text.Length AndAlso (Char.IsLetterOrDigit(m_Text(m_Pos)) OrElse "_-".IndexOf(m_Text(m_Pos)) >= 0 OrElse (number AndAlso ".+".IndexOf(m_Text(m_Pos)) >= 0))
                    m_Pos += 1
                End While
                Return m_Text.Substring(start, m_Pos - start)
            End Function

            ''' <summary> The next keyword or section word, as ISO-10303-21, HEADER, DATA, FILE_SCHEMA. </summary>
            Public Function NextWord() As String
                Peek()
                Return Word()
            End Function

            Public Function AtSemicolon() As Boolean
                If Peek() <> ";"c Then Return False
                m_Pos += 1
                Return True
            End Function

            Public Function NextLabel() As Integer
                Expect("#"c)
                Dim label = Integer.Parse(Word(), Invariant)
                Expect("="c)
                Return label
            End Function

            Public Function AtEntity() As Boolean
                Return Peek() = "#"c
            End Function

            Public Function Arguments() As List(Of Object)
                Dim result = CType(Parameter(), List(Of Object))
                Expect(";"c)
                Return result
            End Function

            Private Function Parameter() As Object
                Dim ch = Peek()
                Select Case ch
                    Case "$"c, "*"c
                        m_Pos += 1
                        Return Nothing
                    Case "#"c
                        m_Pos += 1
                        Return New Ref With {.Label = Integer.Parse(Word(), Invariant)}
                    Case "'"c
                        Return StringValue()
                    Case "."c
                        m_Pos += 1
                        Dim name = Word()
                        Expect("."c)
                        Return New EnumValue With {.Name = name}
                    Case "("c
                        m_Pos += 1
                        Dim items As New List(Of Object)
                        If Peek() = ")"c Then
                            m_Pos += 1
                            Return items
                        End If
                        Do
                            items.Add(Parameter())
                            If Peek() = ")"c Then Exit Do
                            Expect(","c)
                        Loop
                        m_Pos += 1
                        Return items
                    Case """"c
                        Dim close = m_Text.IndexOf(""""c, m_Pos + 1)
                        m_Pos = close + 1
                        Return Nothing
                End Select
                If Char.IsLetter(ch) Then
                    Dim name = Word()
                    Expect("("c)
                    Dim start = m_Pos
                    Dim inner = Parameter()
                    Dim raw = m_Text.Substring(start, m_Pos - start).Trim
                    Expect(")"c)
                    Return New Typed With {.TypeName = name.ToUpperInvariant, .Value = inner, .Raw = raw}
                End If
                Return New Number With {.Text = Word(True)}
            End Function

            ''' <summary> Decodes '' and \\, \X2\...\X0\ and \X4\...\X0\, \X\hh and \S\c; page marks \Px\ are dropped. </summary>
            Private Function StringValue() As String
                Dim text As New StringBuilder
                m_Pos += 1
                Do
                    If m_Pos >= m_Text.Length Then Throw New FormatException("Unterminated string in the STEP file.")
                    Dim ch = m_Text(m_Pos)
                    If ch = "'"c Then
                        If m_Pos + 1 < m_Text.Length AndAlso m_Text(m_Pos + 1) = "'"c Then
                            text.Append("'"c)
                            m_Pos += 2
                            Continue Do
                        End If
                        m_Pos += 1
                        Return text.ToString
                    ElseIf ch = "\"c AndAlso m_Pos + 1 < m_Text.Length Then
                        Dim rest = m_Text.Substring(m_Pos)
                        If rest.StartsWith("\\") Then
                            text.Append("\"c)
                            m_Pos += 2
                        ElseIf rest.StartsWith("\X2\") OrElse rest.StartsWith("\X4\") Then
                            Dim width = If(rest(2) = "2"c, 4, 8)
                            Dim close = rest.IndexOf("\X0\", StringComparison.Ordinal)
                            Dim hex = rest.Substring(4, close - 4)
                            For i = 0 To hex.Length - width Step width
                                text.Append(Char.ConvertFromUtf32(System.Convert.ToInt32(hex.Substring(i, width), 16)))
                            Next
                            m_Pos += close + 4
                        ElseIf rest.StartsWith("\X\") Then
                            text.Append(ChrW(System.Convert.ToInt32(rest.Substring(3, 2), 16)))
                            m_Pos += 5
                        ElseIf rest.StartsWith("\S\") Then
                            text.Append(ChrW(AscW(rest(3)) + 128))
                            m_Pos += 4
                        ElseIf rest.Length > 3 AndAlso rest(1) = "P"c AndAlso rest(3) = "\"c Then
                            m_Pos += 4
                        Else
                            text.Append(ch)
                            m_Pos += 1
                        End If
                    Else
                        text.Append(ch)
                        m_Pos += 1
                    End If
                Loop
            End Function
        End Class

        ''' <summary> Entity types the stand-in does not model are skipped, and references to them read as Nothing. </summary>
        Friend Shared Sub Read(store As IfcStore, text As String)
            Dim parser As New Parser(text)
            If parser.NextWord() <> "ISO-10303-21" OrElse Not parser.AtSemicolon() Then Throw New FormatException("Not a STEP file (ISO-10303-21).")
            If parser.NextWord() <> "HEADER" OrElse Not parser.AtSemicolon() Then Throw New FormatException("The STEP file has no HEADER section.")
            Dim schemas As New List(Of String)
            Do
                Dim name = parser.NextWord()
                If name = "ENDSEC" AndAlso parser.AtSemicolon() Then Exit Do
                Dim args = parser.Arguments()
                If name = "FILE_SCHEMA" Then schemas.AddRange(CType(args(0), List(Of Object)).OfType(Of String))
            Loop
            If Not schemas.Any(Function(s) s.Equals("IFC2X3", StringComparison.OrdinalIgnoreCase)) Then
                Throw New NotSupportedException("Only IFC2X3 files can be opened; this one is of schema " & String.Join(", ", schemas) & ".")
            End If
            If parser.NextWord() <> "DATA" OrElse Not parser.AtSemicolon() Then Throw New FormatException("The STEP file has no DATA section.")

            Dim records As New Dictionary(Of PersistEntity, List(Of Object))
            Dim entities As New Dictionary(Of Integer, PersistEntity)
            While parser.AtEntity()
                Dim label = parser.NextLabel()
                Dim typeName = parser.NextWord().ToUpperInvariant
                Dim args = parser.Arguments()
                Dim type As Type = Nothing
                If EntityTypes().TryGetValue(typeName, type) Then
                    Dim entity = CType(Activator.CreateInstance(type), PersistEntity)
                    store.Instances.Add(entity, label)
                    entities.Add(label, entity)
                    records.Add(entity, args)
                End If
            End While
            store.Instances.Items.Sort(Function(a, b) a.EntityLabel.CompareTo(b.EntityLabel))

            For Each record In records
                Dim names = AttributeNames(record.Key.GetType())
                For i = 0 To Math.Min(names.Length, record.Value.Count) - 1
                    If IsModelled(names(i)) Then SetAttribute(record.Key, record.Key.GetType().GetProperty(names(i)), record.Value(i), entities)
                Next
            Next
        End Sub

        Private Shared Sub SetAttribute(entity As PersistEntity, prop As PropertyInfo, raw As Object, entities As Dictionary(Of Integer, PersistEntity))
            Dim type = prop.PropertyType
            If type.IsGenericType AndAlso type.GetGenericTypeDefinition Is GetType(List(Of)) Then
                Dim list = CType(prop.GetValue(entity), Collections.IList)
                list.Clear()
                For Each item In If(TryCast(raw, List(Of Object)), New List(Of Object))
                    Dim value As Object = Nothing
                    If ConvertValue(item, type.GetGenericArguments(0), entities, value) AndAlso value IsNot Nothing Then list.Add(value)
                Next
            Else
                Dim value As Object = Nothing
                If ConvertValue(raw, type, entities, value) Then prop.SetValue(entity, value)
            End If
        End Sub

        ''' <summary> False where the value does not fit the type (an enum value that the enum does not hold, say); the attribute is then skipped. </summary>
        Private Shared Function ConvertValue(raw As Object, type As Type, entities As Dictionary(Of Integer, PersistEntity), ByRef value As Object) As Boolean
            Dim target = If(Nullable.GetUnderlyingType(type), type)
            value = Nothing
            If raw Is Nothing Then Return Not type.IsValueType OrElse target IsNot type
            If TypeOf raw Is Ref Then
                Dim entity As PersistEntity = Nothing
                If entities.TryGetValue(CType(raw, Ref).Label, entity) AndAlso type.IsInstanceOfType(entity) Then value = entity
                Return Not type.IsValueType
            End If
            If target Is GetType(IfcValue) Then
                Dim typedValue = TryCast(raw, Typed)
                If typedValue Is Nothing Then Return False
                Select Case typedValue.TypeName
                    Case "IFCLABEL"
                        value = New IfcLabel(CStr(typedValue.Value))
                    Case "IFCPARAMETERVALUE"
                        value = New IfcParameterValue(Double.Parse(CType(typedValue.Value, Number).Text, Invariant))
                    Case Else
                        value = New StepValue(typedValue.TypeName, typedValue.Raw, If(TryCast(typedValue.Value, String), typedValue.Raw))
                End Select
                Return True
            End If
            If TypeOf raw Is Typed Then raw = CType(raw, Typed).Value
            If TypeOf raw Is String Then
                If target Is GetType(IfcLabel) Then value = New IfcLabel(CStr(raw))
                If target Is GetType(IfcGloballyUniqueId) Then value = New IfcGloballyUniqueId(CStr(raw))
            ElseIf TypeOf raw Is Number Then
                Dim number = Double.Parse(CType(raw, Number).Text, Invariant)
                If target Is GetType(Double) Then value = number
                If target Is GetType(Integer) Then value = CInt(number)
                If target Is GetType(IfcPositiveLengthMeasure) Then value = New IfcPositiveLengthMeasure(number)
            ElseIf TypeOf raw Is EnumValue Then
                Dim name = CType(raw, EnumValue).Name
                If target Is GetType(Boolean) AndAlso (name = "T" OrElse name = "F") Then value = (name = "T")
                If target.IsEnum AndAlso [Enum].IsDefined(target, name) Then value = [Enum].Parse(target, name)
            End If
            Return value IsNot Nothing
        End Function
#End Region
    End Class
End Namespace

Namespace Xbim.Ifc2x3.MeasureResource
    ''' <summary> A typed value of a type the stand-in does not model, kept as written. </summary>
    Friend Class StepValue
        Implements IfcValue
        Public ReadOnly TypeName As String
        Public ReadOnly Raw As String
        Private ReadOnly m_Text As String

        Public Sub New(typeName As String, raw As String, text As String)
            Me.TypeName = typeName
            Me.Raw = raw
            m_Text = text
        End Sub

        Public Overrides Function ToString() As String
            Return m_Text
        End Function
    End Class
End Namespace
