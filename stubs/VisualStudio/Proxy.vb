' Part of the Visual Studio stand-in (see Devenv.vb): the EnvDTE, VSLangProj and CommandBars
' interfaces are the NuGet packages' own, implemented by Castle proxies over plain model objects.
' One interceptor answers each member from its model object by name (a property, else a method with
' as many parameters) and wraps what it returns in the declared interface. A member the model lacks
' throws, as the IDE does for what a project type lacks.
Imports System.Reflection
Imports Castle.DynamicProxy

''' <summary>
''' A plain model object and the interfaces that its proxy implements.
''' </summary>
Public MustInherit Class DteModel
    Friend Interfaces As Type()
    Friend Proxy As Object

    Protected Sub New(ParamArray Interfaces As Type())
        Me.Interfaces = Interfaces
    End Sub

    ''' <summary>
    ''' The proxy of this model, made once, and again with Declared added where a member declares
    ''' another interface for it (TextSelection.TopPoint is a VirtualPoint, say).
    ''' </summary>
    Public Function AsInterface(Optional ByVal Declared As Type = Nothing) As Object
        If Declared IsNot Nothing AndAlso Declared.IsInterface AndAlso Not Interfaces.Contains(Declared) Then
            Interfaces = Interfaces.Concat({Declared}).ToArray()
            Proxy = Nothing
        End If
        If Proxy Is Nothing Then
            Proxy = ModelProxy.Generator.CreateInterfaceProxyWithoutTarget(Interfaces(0), Interfaces.Skip(1).ToArray(), New ModelInterceptor(Me))
        End If
        Return Proxy
    End Function
End Class

''' <summary>
''' A 1-based collection of models, found by index or by name.
''' </summary>
Public Class ModelCollection
    Inherits DteModel
    Implements IEnumerable

    Public ReadOnly Items As New List(Of Object)
    Public Parent As Object

    Public Sub New(ParamArray Interfaces As Type())
        MyBase.New(Interfaces)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As Object
        If TypeOf Index Is String Then
            For Each x In Items
                If String.Equals(CObj(x).Name, Index, StringComparison.OrdinalIgnoreCase) Then Return x
            Next
            Throw New ArgumentException("No item named " & Index)
        End If
        Return Items(CInt(Index) - 1)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function
End Class

Public Module ModelProxy
    Friend ReadOnly Generator As New ProxyGenerator()

    ''' <summary>
    ''' Turns what a model gives into the declared type: a model into its proxy, an enumerator into
    ''' one of proxies, a number into an enum.
    ''' </summary>
    Public Function ToDeclared(ByVal Value As Object, ByVal Declared As Type) As Object
        If Declared.IsByRef Then Declared = Declared.GetElementType()
        If Value Is Nothing Then
            Return If(Declared.IsValueType AndAlso Declared IsNot GetType(Void), Activator.CreateInstance(Declared), Nothing)
        End If
        If TypeOf Value Is DteModel Then Return CType(Value, DteModel).AsInterface(Declared)
        If TypeOf Value Is IEnumerator Then Return New ProxyEnumerator(CType(Value, IEnumerator))
        If Declared Is GetType(Void) OrElse Declared.IsInstanceOfType(Value) Then Return Value
        If Declared.IsEnum Then Return [Enum].ToObject(Declared, Value)
        Return Convert.ChangeType(Value, Declared)
    End Function

    Private Class ProxyEnumerator
        Implements IEnumerator
        Private ReadOnly Inner As IEnumerator

        Public Sub New(ByVal Inner As IEnumerator)
            Me.Inner = Inner
        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Return ToDeclared(Inner.Current, GetType(Object))
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return Inner.MoveNext()
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Inner.Reset()
        End Sub
    End Class
End Module

Public Class ModelInterceptor
    Implements IInterceptor
    Private ReadOnly Model As Object

    Public Sub New(ByVal Model As Object)
        Me.Model = Model
    End Sub

    Public Sub Intercept(ByVal Call1 As IInvocation) Implements IInterceptor.Intercept
        Const Flags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        Dim Name = Call1.Method.Name
        Dim Args = Call1.Arguments
        Dim T = Model.GetType()
        Dim Result As Object = Nothing

        ' Arguments that are proxies reach the model as the proxies themselves.
        If Name.StartsWith("get_") Or Name.StartsWith("set_") Then
            Dim Indexes = If(Name.StartsWith("get_"), Args.Length, Args.Length - 1)
            Dim Prop = T.GetProperties(Flags).FirstOrDefault(Function(p) String.Equals(p.Name, Name.Substring(4), StringComparison.OrdinalIgnoreCase) AndAlso p.GetIndexParameters().Length = Indexes)
            If Prop IsNot Nothing Then
                If Name.StartsWith("get_") Then
                    Result = Prop.GetValue(Model, Args)
                Else
                    Prop.SetValue(Model, Args(Indexes), Args.Take(Indexes).ToArray())
                End If
                Call1.ReturnValue = ToDeclared(Result, Call1.Method.ReturnType)
                Exit Sub
            End If
            Dim Field = T.GetField(Name.Substring(4), Flags)
            If Field IsNot Nothing And Args.Length = 0 Then
                Call1.ReturnValue = ToDeclared(Field.GetValue(Model), Call1.Method.ReturnType)
                Exit Sub
            End If
            Name = Name.Substring(4)
        End If

        Dim Method = T.GetMethods(Flags).FirstOrDefault(Function(m) String.Equals(m.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso
                                                             m.GetParameters().Length >= Args.Length AndAlso
                                                             m.GetParameters().Skip(Args.Length).All(Function(p) p.IsOptional))
        If Method Is Nothing Then
            Throw New NotImplementedException(T.Name & " does not answer " & Call1.Method.DeclaringType.Name & "." & Call1.Method.Name)
        End If
        Dim CallArgs = Args.Concat(Method.GetParameters().Skip(Args.Length).Select(Function(p) p.DefaultValue)).ToArray()
        Result = Method.Invoke(Model, CallArgs)
        For i = 0 To Args.Length - 1
            If Call1.Method.GetParameters()(i).ParameterType.IsByRef Then
                Call1.SetArgumentValue(i, ToDeclared(CallArgs(i), Call1.Method.GetParameters()(i).ParameterType))
            End If
        Next
        Call1.ReturnValue = ToDeclared(Result, Call1.Method.ReturnType)
    End Sub
End Class
