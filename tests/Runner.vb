' Console runner that finds the Public Shared methods marked with TestAttribute in this assembly,
' visiting types ordered by name. It runs each one, prints PASS, or FAIL with the inner exception,
' and returns 0 only when none failed. Check raises AssertFailed, which reaches the runner wrapped
' in TargetInvocationException.
Imports System.Reflection

<AttributeUsage(AttributeTargets.Method)>
Public Class TestAttribute : Inherits Attribute
End Class

''' <summary>Runs every Public Shared method marked Test; prints "N passed, N failed".</summary>
Public Module Runner
    <STAThread()>
    Function Main(ByVal args As String()) As Integer
        Dim passed As Integer = 0, failed As Integer = 0
        ' Exceptions from event handlers now propagate to the caller instead of opening the error
        ' dialog; this must run before any window is created.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
        For Each t As Type In GetType(Runner).Assembly.GetTypes().OrderBy(Function(x) x.Name)
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                If m.GetCustomAttributes(GetType(TestAttribute), False).Length = 0 Then Continue For
                ' The first argument is a case-sensitive substring filter on method names, e.g.
                ' "Attribute" runs AttributeArrays and AttributeDialogMergesSelectedCells.
                If args.Length > 0 AndAlso Not m.Name.Contains(args(0)) Then Continue For
                Try
                    m.Invoke(Nothing, Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & t.Name & "." & m.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & ex.InnerException.ToString())
                Finally
                    ' Runs after every test, passed or failed, so forms left open never carry into
                    ' the next test.
                    Host.CloseAll()
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function
End Module

Public Class AssertFailed : Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Module Check
    Public Sub Equal(ByVal expected As Object, ByVal actual As Object, Optional ByVal what As String = "")
        ' Object.Equals needs matching runtime types, so boxed Integer 3 does not equal Long 3;
        ' Nothing is printed as "Nothing".
        If Not Object.Equals(expected, actual) Then Throw New AssertFailed(what & " expected <" & If(expected, "Nothing").ToString() & "> but was <" & If(actual, "Nothing").ToString() & ">")
    End Sub

    Public Sub IsTrue(ByVal condition As Boolean, Optional ByVal what As String = "")
        If Not condition Then Throw New AssertFailed("expected true: " & what)
    End Sub
End Module
