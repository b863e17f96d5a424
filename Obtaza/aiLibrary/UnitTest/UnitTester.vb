Imports System.Reflection

Namespace aiLibrary.UnitTest
    ''' <summary>
    ''' Attribute for marking class methods as unit tests.
    ''' </summary>
    Public Class UnitTestMethodAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Unit test runner class for discovering and executing unit tests.
    ''' Methods are considered tests if they are static, take no parameters
    ''' and are marked with the UnitTestMethodAttribute.
    ''' </summary>
    Public Class UnitTester

        ''' <summary>
        ''' Represents an error that occurred during unit test execution.
        ''' </summary>
        Public Class Failure
            ''' <summary>
            ''' All fields are set only in the constructors; ex stays Nothing for failures recorded
            ''' by AssertFailure.
            ''' </summary>
            Public ReadOnly Context As String = ""
            Public ReadOnly Description As String = ""
            Public Readonly ex As Exception = Nothing
            Public Readonly ClassName As String = ""

            Public Sub New(ByVal Context As String, ByVal ClassName As String, ByVal Description As String)
                Me.Description = Description
                Me.Context = Context
                Me.ClassName = ClassName
            End Sub
            Public Sub New(ByVal Context As String, ByVal ClassName As String, ByVal ex As Exception)
                Me.Context = Context
                Me.ClassName = ClassName
                Me.ex = ex
                ' Description is copied from the exception's message, so for caught exceptions the
                ' Description and Exception columns show the same text.
                Description = ex.Message
            End Sub

            Public Overrides Function ToString() As String
                Return "Unit test failure in [" & Context & "] " & Description
            End Function
        End Class

        ''' <summary>
        ''' Collection of Failures.
        ''' </summary>
        Public Shared ReadOnly Failures As New List(Of Failure)

        ''' <summary>
        ''' While False, AssertFailure records nothing. Execute sets it for the length of a run.
        ''' </summary>
        Private Shared IsTesting As Boolean = False
        Private Shared CurrentTestClass As String = ""
        Private Shared UnitTestDescription As String = ""

        ''' <summary>
        ''' The label is added to the context of later failures. Execute clears it before each test
        ''' so one test's label never carries into the next.
        ''' </summary>
        Public Shared Sub StartUnitTest(Optional ByVal Description As String = "")
            UnitTestDescription = Description
        End Sub

        Private Shared Function CurrentTestDescription() As String
            Return "Unit Test: " & UnitTestDescription
        End Function

        ''' <summary>
        ''' Adds an entry to the list of failures, using the Method calling this function.  
        ''' Call it if a condition fails a test case.
        ''' </summary>
        ''' <param name="Description">A description of the reason for failure, f/ex: Addition should not produce NaN.</param>
        Public Shared Sub AssertFailure(ByVal Description As String)
            If Not IsTesting Then Exit Sub
            ' Passing True captures file and line info. Frame 1 is the method that called
            ' AssertFailure. File and line are present only when symbol information is available.
            Dim StackTrace As New StackTrace(True)
            Dim FrameOfCallingMethod As StackFrame = StackTrace.GetFrame(1)
            Failures.Add(New Failure(CurrentTestDescription() & " (" & FrameOfCallingMethod.GetFileName & " Line " & FrameOfCallingMethod.GetFileLineNumber & ")", CurrentTestClass, Description))
        End Sub

        ''' <summary>
        ''' Executes unit tests defined as static noargs methods marked with a UnitTestMethodAttribute.
        ''' </summary>
        ''' <param name="AssemblyToTest">Assembly to test, or null for the calling assembly.</param>
        Public Shared Sub Execute(Optional ByVal AssemblyToTest As Assembly = Nothing)
            ' Set before any test runs so AssertFailure calls record. Clearing means each run
            ' reports only its own failures.
            IsTesting = True
            Failures.Clear()

            ' This must be evaluated here, because it returns the assembly of the method that
            ' called Execute.
            If AssemblyToTest Is Nothing Then AssemblyToTest = Assembly.GetCallingAssembly()

            For Each CurrentClass As Type In AssemblyToTest.GetTypes
                If Not CurrentClass.IsClass Then Continue For
                CurrentTestClass = CurrentClass.Name
                ' Only static methods are scanned, both public and non-public. Instance methods
                ' are never run.
                For Each Method As MethodInfo In CurrentClass.GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                    Dim Attributes() As Object = Method.GetCustomAttributes(True)
                    For Each Attr As Object In Attributes
                        If TypeOf Attr Is UnitTestMethodAttribute Then

                            Try
                                StartUnitTest()

                                'Static method, so no instance is passed
                                Method.Invoke(Nothing, New Object() {})
                            Catch ex As TargetInvocationException                                               'Unit test failure
                                ' Invoke wraps anything the test throws in
                                ' TargetInvocationException. The inner exception is the one the
                                ' test raised.
                                Failures.Add(New Failure(CurrentClass.Name & "." & Method.ToString() & CurrentTestDescription(), CurrentTestClass, ex.InnerException))
                            Catch ex As Exception                                                               'Something else
                                ' Exceptions reaching here come from Invoke itself, for example a
                                ' TargetParameterCountException when a marked method takes
                                ' parameters.
                                Failures.Add(New Failure(CurrentClass.Name & "." & Method.Name & CurrentTestDescription(), CurrentTestClass, ex))
                            End Try

                        End If
                    Next
                Next
            Next

            ' After this point, AssertFailure calls are ignored again.
            IsTesting = False

            ' The message box is shown even when there are zero failures, and it blocks until
            ' dismissed.
            MsgBox(Failures.Count & " failures")

            If Failures.Count > 0 Then
                ' The dialog reads the shared Failures list in its Load handler.
                Using TestResultsDisplay As New UnitTestFailuresDisplay
                    TestResultsDisplay.ShowDialog()
                End Using
            End If

        End Sub


    End Class
End Namespace
