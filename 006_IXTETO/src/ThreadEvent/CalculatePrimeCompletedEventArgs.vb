Imports System.ComponentModel

Namespace ThreadEvent

    ''' <summary>
    ''' Completion args that carry the worker's results. Reading a result after an error or a
    ''' cancel throws, as AsyncCompletedEventArgs does.
    ''' </summary>
    Public Class CalculatePrimeCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        ''' <summary>
        ''' The initial 0 and 1 never show: the constructor, the only code that sets these fields,
        ''' overwrites all three.
        ''' </summary>
        Private numberToTestValue As Integer = 0
        Private firstDivisorValue As Integer = 1
        Private isPrimeValue As Boolean

        ''' <summary>
        ''' Results are kept whatever e and cancelled say; the base class holds those two, and the
        ''' getters consult them on every read.
        ''' </summary>
        Public Sub New(ByVal numberToTest As Integer, ByVal firstDivisor As Integer, ByVal isPrime As Boolean, ByVal e As Exception, ByVal cancelled As Boolean, ByVal state As Object)
            MyBase.New(e, cancelled, state)
            numberToTestValue = numberToTest
            firstDivisorValue = firstDivisor
            isPrimeValue = isPrime
        End Sub

        Public ReadOnly Property NumberToTest() As Integer
            Get
                ' Checked on each read, so a Completed handler must test Error and Cancelled
                ' before it reads NumberToTest, FirstDivisor or IsPrime.
                RaiseExceptionIfNecessary()
                Return numberToTestValue
            End Get
        End Property

        Public ReadOnly Property FirstDivisor() As Integer
            Get
                RaiseExceptionIfNecessary()
                Return firstDivisorValue
            End Get
        End Property

        Public ReadOnly Property IsPrime() As Boolean
            Get
                RaiseExceptionIfNecessary()
                Return isPrimeValue
            End Get
        End Property
    End Class

End Namespace
