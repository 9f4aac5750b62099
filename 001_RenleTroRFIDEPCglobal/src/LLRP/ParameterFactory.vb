Imports System.Reflection

Namespace LLRP
    ''' <summary>
    ''' Parses LLRP parameters by their type: each parameter class of this library that declares a
    ''' _Type constant and a New(BinaryReader) constructor parses its own type. Custom parameters
    ''' (type 1023) go to the registered parsers, else to UnknownCustomParameter; any other unknown
    ''' TLV type becomes an UnknownTLVParameter holding its bytes.
    ''' </summary>
    Public NotInheritable Class ParameterFactory
        Public Delegate Function ParseCustomParameterDelegate(ByVal br As BinaryReader) As CustomParameter

        Private Shared ReadOnly mCustomParsers As New List(Of ParseCustomParameterDelegate)
        ''' <summary>
        ''' Built once when the class is first used, by scanning this assembly, so a parameter type
        ''' cannot be added later except through RegisterCustomParameters.
        ''' </summary>
        Private Shared ReadOnly mParsers As Dictionary(Of UInt16, ConstructorInfo) = FindParsers()

        Private Sub New()
        End Sub

        Private Shared Function FindParsers() As Dictionary(Of UInt16, ConstructorInfo)
            Dim Parsers As New Dictionary(Of UInt16, ConstructorInfo)
            For Each T As Type In GetType(Parameter).Assembly.GetTypes()
                ' CustomParameter subclasses are skipped because type 1023 is routed through the
                ' custom parsers in ParseOne instead.
                If T.IsAbstract OrElse Not GetType(Parameter).IsAssignableFrom(T) OrElse GetType(CustomParameter).IsAssignableFrom(T) Then Continue For
                Dim TypeField As FieldInfo = T.GetField("_Type", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim Ctor As ConstructorInfo = T.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Type() {GetType(BinaryReader)}, Nothing)
                ' IsLiteral requires _Type to be a Const; a Shared ReadOnly field of that name is
                ' not picked up.
                If TypeField Is Nothing OrElse Not TypeField.IsLiteral OrElse Ctor Is Nothing Then Continue For
                Dim Code As UInt16 = Convert.ToUInt16(TypeField.GetRawConstantValue())
                ' When two classes declare the same code, the first one enumerated keeps it and
                ' the later one is silently ignored.
                If Not Parsers.ContainsKey(Code) Then Parsers.Add(Code, Ctor)
            Next
            Return Parsers
        End Function

        ''' <summary>Adds a parser that is offered every custom parameter first; it returns Nothing for those it does not know.</summary>
        Public Shared Sub RegisterCustomParameters(ByVal Parser As ParseCustomParameterDelegate)
            ' The lock and the Contains check let several threads register, and registering the
            ' same delegate twice has no effect.
            SyncLock mCustomParsers
                If Not mCustomParsers.Contains(Parser) Then mCustomParsers.Add(Parser)
            End SyncLock
        End Sub

        ''' <summary>Parses the parameters held by the next Count bytes.</summary>
        Public Shared Function ParseAll(ByVal br As BinaryReader, ByVal Count As UInt32) As List(Of Parameter)
            Dim Result As New List(Of Parameter)
            ' Parsing stops once the reader reaches or passes EndPosition. For example, with Count
            ' 14 at position 100 the end is 114; a last parameter ending at 118 throws. A Count of
            ' 0 returns an empty list.
            Dim EndPosition As Long = br.Position + Count
            While br.Position < EndPosition
                Result.Add(ParseOne(br))
            End While
            If br.Position <> EndPosition Then Throw New Exception(String.Format("Parameters overran their {0} bytes", Count))
            Return Result
        End Function

        Public Shared Function ParseOne(ByVal br As BinaryReader) As Parameter
            Dim Code As UInt16
            If TVParameter.IsTVParameter(br) Then
                Code = TVParameter.PeekParameterType(br)
            Else
                Code = TLVParameter.PeekParameterType(br)
            End If

            If Code = CustomParameter._Type Then
                Dim Parsers As ParseCustomParameterDelegate()
                SyncLock mCustomParsers
                    ' Parsers are run on a snapshot copy, so registrations made during parsing do
                    ' not alter this loop.
                    Parsers = mCustomParsers.ToArray()
                End SyncLock
                For Each Parser As ParseCustomParameterDelegate In Parsers
                    ' Each parser reads from the same position, so one that returns Nothing must
                    ' leave the reader where it found it for the next parser and for
                    ' UnknownCustomParameter.
                    Dim Custom As CustomParameter = Parser(br)
                    If Custom IsNot Nothing Then Return Custom
                Next
                Return New UnknownCustomParameter(br)
            End If

            Dim Ctor As ConstructorInfo = Nothing
            If mParsers.TryGetValue(Code, Ctor) Then
                Try
                    Return CType(Ctor.Invoke(New Object() {br}), Parameter)
                Catch ex As TargetInvocationException
                    ' Callers get the constructor's own exception, not the reflection wrapper.
                    Throw ex.InnerException
                End Try
            End If
            ' A TV parameter carries no length field, so an unknown one cannot be skipped.
            If TVParameter.IsTVParameter(br) Then Throw New Exception(String.Format("Unknown TV parameter type {0}: its length can't be known", Code))

            ' Activator with NonPublic flags is used because UnknownTLVParameter's reader
            ' constructor is not public.
            Return CType(Activator.CreateInstance(GetType(UnknownTLVParameter), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {br}, Nothing), Parameter)
        End Function
    End Class
End Namespace
