Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace EXEParamHelper

    Public Module EXEParamHelper

        ''' <summary>
        ''' Holds one decoded parameter as raw XML. Nothing is deserialized until GetAs is called,
        ''' so each value can be read as its own type.
        ''' </summary>
        Public Structure ExeParam
            Public ReadOnly Xml As String


            Public Sub New(ByVal Val As String)
                Xml = Val
            End Sub

            Public Function GetAs(Of T)() As T
                Return Deserialize(Of T)(Xml)
            End Function


        End Structure

        Public Structure kvp
            Public key, value As String
        End Structure

        ''' <summary>
        ''' Encodes a list of parameters. 
        ''' Serializes each parameter using XmlSerializer.
        ''' </summary>
        ''' <param name="Sep">Separator between parameters, default is :</param>
        ''' <param name="Escape">Escape character for separators, default is \</param>
        Public Function EncodeParameters(Parameters As Object(), Optional Sep As Char = ":"c, Optional Escape As Char = "\"c) As String
            ' Sep and Escape must differ and must not be control characters. If they were equal,
            ' an escaped separator could not be told apart from a doubled escape.
            If Sep = Escape OrElse Char.IsControl(Sep) OrElse Char.IsControl(Escape) Then
                Throw New ArgumentException("Sep e Escape non possono essere vuoti o uguali!")
            End If

            ' Escapes are doubled before separators are prefixed. In the other order, the escape
            ' added in front of each separator would be doubled too. Example: a serialized "a:b\c"
            ' becomes "a\:b\\c".
            Return String.Join(Sep, (From P As Object In Parameters Select Serialize(P).Replace(Escape, Escape & Escape).Replace(Sep, Escape & Sep)))
        End Function

        ''' <summary>
        ''' Decodes a list of parameters. Returns structs with lazy loading on .GetAs(Of T) to deserialize
        ''' </summary>
        ''' <param name="Sep">Separator between parameters, default is :</param>
        ''' <param name="Escape">Escape character for separators, default is \</param>
        Public Function DecodeParameters(ParamString As String, Optional Sep As Char = ":"c, Optional Escape As Char = "\"c) As ExeParam()
            If Sep = Escape OrElse Char.IsControl(Sep) OrElse Char.IsControl(Escape) Then
                Throw New ArgumentException("Sep e Escape non possono essere vuoti o uguali!")
            End If

            Dim ParamSep As String = Regex.Escape(Sep.ToString)
            Dim ParamEsc As String = Regex.Escape(Escape.ToString)

            ' Splits only on separators that no escape character has escaped, then undoes the
            ' escaping in each piece. An empty ParamString gives one ExeParam holding "", and its
            ' GetAs returns Nothing.
            Return (From s As String In Regex.Split(ParamString, "(?<!($|[^" & ParamEsc & "])(" & ParamEsc & ParamEsc & ")*?" & ParamEsc & ")" & ParamSep) Select s.Replace(Escape & Sep, Sep).Replace(Escape & Escape, Escape)).Select(Function(s) New ExeParam(s)).ToArray()
        End Function

        ''' <summary>
        ''' Encodes a single command-line argument. 
        ''' Escapes every " and the \ before it, and encloses the argument between " if it contains whitespace
        ''' </summary>
        Public Function EncodeParameterArgument(ByVal original As String) As String
            ' Null or empty input is returned as it is, not turned into "".
            If String.IsNullOrEmpty(original) Then
                Return original
            End If
            ' Puts a backslash before every quote and doubles the backslashes right before it.
            ' Example: a"b becomes a\"b, and a\"b becomes a\\\"b.
            Dim value As String = Regex.Replace(original, "(\\*)" & """", "$1\$0", RegexOptions.Compiled)
            ' Only values containing whitespace are quoted. Trailing backslashes are doubled so
            ' they do not escape the closing quote. Example: C:\my dir\ becomes "C:\my dir\\".
            value = Regex.Replace(value, "^(.*\s.*?)(\\*)$", """$1$2$2""", RegexOptions.Compiled Or RegexOptions.Singleline)
            Return value
        End Function

        ''' <summary>
        ''' Serializes using XmlSerializer, omitting XmlDeclaration
        ''' </summary>
        ''' <param name="Obj">Object to serialize</param>
        Public Function Serialize(Obj As Object) As String
            Dim Result As String = String.Empty

            Dim Writer As New IO.StringWriter
            Dim SetS As New XmlWriterSettings With {.OmitXmlDeclaration = True}

            Using XWriter As XmlWriter = XmlWriter.Create(Writer, SetS)
                ' Nothing has no runtime type, so a serializer for Object is used.
                Dim S As New XmlSerializer(If(Obj Is Nothing, GetType(Object), Obj.GetType))
                S.Serialize(XWriter, Obj)
                Result = Writer.ToString
            End Using

            Return Result
        End Function


        ''' <summary>
        ''' Deserializes using XmlSerializer.
        ''' Returns Nothing if xml is empty. Don't call if xml is whitespace or the serializer will trip with exceptions!
        ''' </summary>
        Public Function Deserialize(Of T)(xml As String) As T

            ' Null or empty gives Nothing, which is the default value when T is a value type.
            If String.IsNullOrEmpty(xml) Then
                Return Nothing
            End If

            Dim ReadXML As New IO.StringReader(xml)
            Dim Reader As XmlReader = XmlReader.Create(ReadXML)

            Dim Serializer As New XmlSerializer(GetType(T))
            ' CanDeserialize checks that the root element matches T. Any other XML throws here
            ' instead of returning a partial object.
            If Serializer.CanDeserialize(Reader) Then
                Return CType(Serializer.Deserialize(Reader), T)
            Else
                Throw New Exception("Cannot deserialize")
            End If

        End Function


    End Module

End Namespace
