Imports System
Imports System.Threading

Imports convertor

''' <summary>
''' thread utility, handling threads.
''' </summary>
''' <remarks></remarks>
Public Module threads
	''' <summary>
	''' delegate for thread's invoke operation.
	''' </summary>
	''' <param name="obj"></param>
	''' <remarks></remarks>
	Public Delegate Sub threadinvoke(ByVal obj As Object)

	''' <summary>
	''' wrapper class that can pass parameter to thread-invoke.
	''' </summary>
	''' <remarks></remarks>
	Public Class threadStart2
		Public start As threadinvoke
		Public para As Object
	End Class

	''' <summary>
	''' core thread sub handler function.
	''' </summary>
	''' <param name="obj"></param>
	''' <remarks>you cannot transfer a method(address of) to thread sub, so wrap it in class.</remarks>
	Private Sub threadsub(ByVal obj As Object)
		Dim param As threadStart2 = Nothing
		param = cast(Of threadStart2)(obj, False)
		_debug.assert(param IsNot Nothing, "cannot get valid parameter.")

		param.start(param.para)
	End Sub

	''' <summary>
	''' define a parameterized-thread-start.
	''' </summary>
	''' <param name="invoke">thread invoke</param>
	''' <param name="parameter">parameter that pass to thread invoke method.</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function startThread(ByVal invoke As threadinvoke, ByVal parameter As Object) As Thread
		Dim ret As Thread = Nothing

		ret = New Thread(AddressOf threadsub)

		Dim param As threadStart2 = Nothing
		param = New threadStart2()
		param.start = invoke
		param.para = parameter

		ret.Start(param)

		Return ret
	End Function

End Module
