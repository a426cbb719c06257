' Declares delegate types that take a fixed number of Object parameters and return Object, named
' by their parameter count: zero, one, ten, eleven and twelve. A caller can wrap a method of
' matching arity in one of these delegates and invoke it purely through Object arguments and an
' Object result.
Namespace Fenmetia.Insight
Public Delegate Function InternalExecuteProxy0() As Object ' SV-5277
Public Delegate Function InternalExecuteProxy1([param1] As Object) As Object
Public Delegate Function InternalExecuteProxy10([param1] As Object, [param2] As Object, [param3] As Object, [param4] As Object, [param5] As Object, [param6] As Object, [param7] As Object, [param8] As Object, [param9] As Object, [param10] As Object) As Object
Public Delegate Function InternalExecuteProxy11([param1] As Object, [param2] As Object, [param3] As Object, [param4] As Object, [param5] As Object, [param6] As Object, [param7] As Object, [param8] As Object, [param9] As Object, [param10] As Object, [param11] As Object) As Object
Public Delegate Function InternalExecuteProxy12([param1] As Object, [param2] As Object, [param3] As Object, [param4] As Object, [param5] As Object, [param6] As Object, [param7] As Object, [param8] As Object, [param9] As Object, [param10] As Object, [param11] As Object, [param12] As Object) As Object

End Namespace
