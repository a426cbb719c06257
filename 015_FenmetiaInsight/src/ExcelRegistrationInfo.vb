' Builds what ExcelDna needs to register one configured function: it validates the function,
' creates its function and argument attributes, and emits a dynamic method whose body forwards all
' its arguments to InternalExecute.Execute. The emitted method takes one Object per visible
' parameter, packs those values into an Object array in parameter order, and passes the array with
' the function's position in FunctionManager.Functions. That method is wrapped in a delegate type
' looked up by name from the visible parameter count. The resulting instance pairs the delegate
' with the method attribute and the argument attributes, which are kept in the same order as the
' delegate's parameters.
Imports System.Reflection.Emit
Imports ExcelDna.Integration
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class ExcelRegistrationInfo

    Public ReadOnly Property MethodDelegate As [Delegate]
    Public ReadOnly Property MethodAttribute As Object
    Public ReadOnly Property ArgumentAttributes As List(Of Object)

    ''' <summary>
    ''' Private, so instances come only from FromFunction, which keeps the delegate and its
    ''' attributes consistent with each other.
    ''' </summary>
    Private Sub New(ByVal methodDelegate As [Delegate], ByVal methodAttribute As Object, ByVal argumentAttributes As List(Of Object))
        Me.MethodDelegate = methodDelegate
        Me.MethodAttribute = methodAttribute
        Me.ArgumentAttributes = argumentAttributes
    End Sub

    Public Shared Function FromFunction(ByVal fun As [Function]) As ExcelRegistrationInfo
        ' The query is deferred, so each Count call enumerates fun.Parameters again. Its order
        ' fixes argument positions: the nth visible parameter becomes argument n of the emitted
        ' method and element n of the array passed on.
        Dim visibleParameters = From item In fun.Parameters Where item.IsVisible

        ' check parameter count
        If visibleParameters.Count > 30 Then
            ' Only visible parameters count toward the limit of 30, so a function may declare more
            ' parameters as long as at most 30 of them are visible.
            Throw New InsightException($"Unable to register '{fun.Name}'.  Visible parameters exceed the maximum number of supported parameters of {30}.")
        End If

        If fun.Name.Contains(" ") Then
            ' A name containing a space is rejected here, before any attribute or IL is built.
            Throw New InsightException($"Unable to register '{fun.Name}'.  Function names cannot contain spaces.")
        End If

        If fun.Query Is Nothing Then
            ' A function without a query fails at registration time rather than when the worksheet
            ' calls it.
            Throw New InsightException($"Unable to register '{fun.Name}'.  No query specified.")
        End If

        ' A function is hidden unless Visible.IsTrue holds, and its category text comes from
        ' CategoryManager.
        Dim exFunctionAttr = New ExcelFunctionAttribute With
            {
                .Name = fun.Name,
                .Description = fun.Description,
                .Category = CategoryManager.GetCategory(fun).Description,
                .IsThreadSafe = fun.IsThreadSafe,
                .IsHidden = Not fun.Visible.IsTrue,
                .SuppressOverwriteError = True
            }

        Dim argumentAttributes As New List(Of Object)
        Dim methodArgumentTypes As New List(Of Type)
        ' Each visible parameter adds one argument attribute and one Object-typed parameter, so
        ' both lists stay index-aligned with the Ldarg indices emitted below.
        For Each Prm In visibleParameters
            Dim exArgAttr = New ExcelArgumentAttribute With
                {
                    .Name = Prm.DisplayName,
                    .Description = Prm.Description
                }
            argumentAttributes.Add(exArgAttr)
            methodArgumentTypes.Add(GetType(Object))
        Next

        ' No owner type is given; the name is the function name, the return type is Object, and
        ' the parameter types are all Object.
        Dim dynamicMethod = New System.Reflection.Emit.DynamicMethod(fun.Name, GetType(Object), methodArgumentTypes.ToArray)

        Dim ilGen = dynamicMethod.GetILGenerator

        Dim localResult = ilGen.DeclareLocal(GetType(Object))
        Dim returnTarget = ilGen.DefineLabel()

        ilGen.Emit(OpCodes.Nop)

        ' call InternalExecute.Execute(<function-index>, <method-arguments>)
        ilGen.Emit(OpCodes.Ldc_I4, FunctionManager.Functions.IndexOf(fun))                 '   push fun index
        ' The function index is baked in as a constant when the method is emitted, so the emitted
        ' method depends on FunctionManager.Functions keeping the same order afterwards. Together
        ' with the array size, it is the first of the two values Execute receives.
        ilGen.Emit(OpCodes.Ldc_I4, visibleParameters.Count)                                '   push array size
        ilGen.Emit(OpCodes.Newarr, GetType(Object))                                        '   create new array
        ' For two parameters, the loop emits dup, 0, arg0, stelem and then dup, 1, arg1, stelem.
        ' Dup keeps the array reference on the stack after each store, so after the loop the stack
        ' holds the index and the filled array.
        For i As Integer = 0 To visibleParameters.Count - 1
            ilGen.Emit(OpCodes.Dup)             '                                          '   dup array ref, so it is left on the stack
            ilGen.Emit(OpCodes.Ldc_I4, i)       '                                          '   push index
            ilGen.Emit(OpCodes.Ldarg, i)        '                                          '   push value
            ilGen.Emit(OpCodes.Stelem_Ref)      '                                          '   set array element
        Next
        ' Execute is resolved by its exact signature (Integer, Object()), matching the two values
        ' left on the stack.
        ilGen.Emit(OpCodes.Call, GetType(InternalExecute).GetMethod("Execute", {GetType(Integer), GetType(Object).MakeArrayType}))
        ilGen.Emit(OpCodes.Stloc, localResult)

        ' return the result
        ilGen.Emit(OpCodes.Br_S, returnTarget)
        ' The branch targets the label that follows it directly, so control simply falls through
        ' and returns the stored result.
        ilGen.MarkLabel(returnTarget)
        ilGen.Emit(OpCodes.Ldloc, localResult)
        ilGen.Emit(OpCodes.Ret)

        ilGen = Nothing

        ' With 3 visible parameters this looks up "<namespace>.InternalExecuteProxy3". The
        ' signature of that delegate type must match three Object parameters returning Object, or
        ' CreateDelegate throws.
        Dim delType = Type.GetType($"{GetType(InternalExecute).Namespace}.InternalExecuteProxy{visibleParameters.Count}")
        Dim delObj = dynamicMethod.CreateDelegate(delType)

        Return New ExcelRegistrationInfo(delObj, exFunctionAttr, argumentAttributes)

    End Function

End Class
End Namespace
