Imports System.Reflection

''' <summary>Marks a test: a Public Sub with no parameters in a test module.</summary>
<AttributeUsage(AttributeTargets.Method)>
Public Class TestAttribute
    Inherits Attribute
End Class

''' <summary>
''' Runs every test of this assembly on one STA thread, as the program runs its form, and ends with
''' the line "N passed, N failed". The XMLFlow stand-in must be running (see the test script).
''' </summary>
Module TestRunner
    <STAThread()>
    Function Main(ByVal Args() As String) As Integer
        Dim Passed As Integer = 0, Failed As Integer = 0
        For Each T As Type In GetType(TestRunner).Assembly.GetTypes()
            For Each M As MethodInfo In T.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                If M.GetCustomAttributes(GetType(TestAttribute), False).Length = 0 Then Continue For
                If Args.Length > 0 AndAlso Not M.Name.Contains(Args(0)) Then Continue For
                Try
                    M.Invoke(Nothing, Nothing)
                    Passed += 1
                    Console.WriteLine("PASS " & T.Name & "." & M.Name)
                Catch ex As TargetInvocationException
                    Failed += 1
                    Console.WriteLine("FAIL " & T.Name & "." & M.Name & ": " & ex.InnerException.ToString)
                Finally
                    TestSupport.CloseForm()
                End Try
            Next
        Next
        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        Return If(Failed = 0, 0, 1)
    End Function
End Module
