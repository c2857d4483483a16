Imports System
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Threading

Namespace ThreadEvent

    ''' <summary>
    ''' Tests one number for primality on a background thread. It reports progress and the result
    ''' through AsyncOperation, so handlers run on the caller's synchronization context.
    ''' </summary>
    Public Class PrimeNumberCalculator

        Private onProgressReportDelegate As SendOrPostCallback
        Private onCompletedDelegate As SendOrPostCallback
        Private completionMethodDelegate As SendOrPostCallback

        ''' <summary>
        ''' Maps each taskId to its AsyncOperation. All access locks SyncRoot, because the worker
        ''' and the caller's thread both use it.
        ''' </summary>
        Private userStateToLifetime As New HybridDictionary()

        Private Delegate Sub MY_WorkerEventHandler(ByVal numberToCheck As Integer, ByVal asyncOp As AsyncOperation, ByVal completionMethodDelegate As SendOrPostCallback)
        Private m_WorkerEventHandler As MY_WorkerEventHandler

        Private components As Container = Nothing

        Public Event ProgressChanged As ProgressChangedEventHandler
        Public Event CalculatePrimeCompleted As CalculatePrimeCompletedEventHandler

        Public Sub New()
            onProgressReportDelegate = New SendOrPostCallback(AddressOf ReportProgress)
            onCompletedDelegate = New SendOrPostCallback(AddressOf CalculateCompleted)
            completionMethodDelegate = New SendOrPostCallback(AddressOf CompletionMethod)

        End Sub


        '/ <summary>
        '/ This method consturcts the async operation and starts the actual
        '/ work method on a separate thread.
        '/ </summary>
        '/ <param name="numberToTest"></param>
        '/ <param name="TaskID"></param>
        Public Overridable Sub CalculatePrimeAsync(ByVal numberToTest As Integer, ByVal taskId As Object)

            ' Create an AsyncOperation for taskId.
            Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

            SyncLock Me.userStateToLifetime.SyncRoot
                ' If taskId is already in the dictionary for this instance,
                ' throw an exception.
                If Me.userStateToLifetime.Contains(taskId) Then
                    ' A duplicate taskId is rejected before any work starts. An id becomes free
                    ' again when CompletionMethod or CancelAsync removes it.
                    Throw New ArgumentException("Task ID parameter must be unique", "taskId")
                End If

                Me.userStateToLifetime(taskId) = asyncOp
            End SyncLock

            ' Start the asynchronous operation.
            m_WorkerEventHandler = New MY_WorkerEventHandler(AddressOf CalculateWorker)

            ' The worker runs through delegate BeginInvoke, and no EndInvoke follows. Results come
            ' back only through completionMethodDelegate.
            m_WorkerEventHandler.BeginInvoke(numberToTest, asyncOp, completionMethodDelegate, Nothing, Nothing)

        End Sub

        '/ <summary>
        '/ This method cancels a pending asynchronous operation.
        '/ </summary>
        Public Sub CancelAsync(ByVal taskId As Object)

            Dim asyncOp As AsyncOperation


            SyncLock Me.userStateToLifetime.SyncRoot
                asyncOp = CType(Me.userStateToLifetime(taskId), AsyncOperation)
                If asyncOp IsNot Nothing Then
                    ' Posts a cancelled completion (firstDivisor 1, not prime) for the task if it
                    ' is still registered.
                    Dim e As New CalculatePrimeCompletedEventArgs(0, 1, False, Nothing, True, asyncOp.UserSuppliedState)
                    asyncOp.PostOperationCompleted(onCompletedDelegate, e)
                    Me.userStateToLifetime.Remove(taskId)
                End If
            End SyncLock
        End Sub

        ' True once the operation is no longer the registered one for its taskId.
        Private Function TaskCanceled(ByVal asyncOp As AsyncOperation) As Boolean
            SyncLock Me.userStateToLifetime.SyncRoot
                Return Me.userStateToLifetime(asyncOp.UserSuppliedState) IsNot asyncOp
            End SyncLock
        End Function

        ' This is the method that does the actual work.
        Private Sub CalculateWorker(ByVal numberToTest As Integer, ByVal asyncOp As AsyncOperation, ByVal completionMethodDelegate As SendOrPostCallback)
            Dim isPrimeNumber As Boolean = False
            ' The default of 1 means no divisor was found. It is kept if an exception is caught.
            Dim firstDivisor As Integer = 1
            Dim ex As Exception = Nothing
            Try
                ' Any exception is not thrown here; it is handed to the completion event in ex.
                Dim primes As ArrayList = BuildPrimeNumberList(numberToTest, asyncOp)
                isPrimeNumber = IsPrime(primes, numberToTest, firstDivisor)
            Catch exc As Exception
                ex = exc
            End Try
            Dim completeState As New CalculatePrimeState(numberToTest, firstDivisor, isPrimeNumber, ex, asyncOp)
            ' Called directly, so CompletionMethod runs on this worker thread and not on the UI
            ' thread.
            completionMethodDelegate.Invoke(completeState)
        End Sub

        Private Function BuildPrimeNumberList(ByVal numberToTest As Integer, ByVal asyncOp As AsyncOperation) As ArrayList
            Dim e As ProgressChangedEventArgs = Nothing
            Dim firstDivisor As Integer
            ' The list is seeded with 2 and 3, and only odd n from 5 upward are tested. It
            ' collects every prime below numberToTest, and numberToTest itself is excluded.
            Dim n As Integer = 5

            Dim primes As New ArrayList()

            ' Add the first prime numbers.
            primes.Add(2)
            primes.Add(3)

            Do While n < numberToTest AndAlso Not TaskCanceled(asyncOp)
                If IsPrime(primes, n, firstDivisor) Then
                    ' The percentage is n over numberToTest times 100; for example, n = 50 and
                    ' numberToTest = 200 give 25.
                    e = New CalculatePrimeProgressChangedEventArgs(n, CType((CSng(n) / CSng(numberToTest) * 100), Integer), asyncOp.UserSuppliedState)
                    asyncOp.Post(onProgressReportDelegate, e)

                    primes.Add(n)
                    ' Yield the rest of this time slice.
                    Thread.Sleep(0)
                End If

                n += 2

                ' Progress is posted on every step, so a prime produces two posts: the one with
                ' the prime, then this one.
                e = New ProgressChangedEventArgs(CType((CSng(n) / CSng(numberToTest) * 100), Integer), asyncOp.UserSuppliedState)
                asyncOp.Post(onProgressReportDelegate, e)
            Loop
            Return primes
        End Function

        ' Method to test for prime numbers.
        Private Function IsPrime(ByVal primes As ArrayList, ByVal n As Integer, ByRef firstDivisor As Integer) As Boolean
            Dim foundDivisor As Boolean = False
            Dim exceedsSquareRoot As Boolean = False

            Dim i As Integer = 0
            Dim divisor As Integer = 0
            firstDivisor = 1

            ' The loop stops at the first divisor, or once divisor squared exceeds n. For n = 25
            ' it finds 5, since 25 is not above 25, so firstDivisor is 5. For n = 29 it stops at
            ' 7, since 49 > 29, and reports prime.
            Do While Not foundDivisor AndAlso Not exceedsSquareRoot AndAlso i < primes.Count
                divisor = CInt(primes(i))
                i += 1
                If divisor * divisor > n Then
                    exceedsSquareRoot = True
                ElseIf n Mod divisor = 0 Then
                    firstDivisor = divisor
                    foundDivisor = True
                End If
            Loop
            ' If the list runs out before the square root is passed, n counts as prime. That is
            ' correct only when primes holds every prime up to the square root of n.
            Return Not foundDivisor AndAlso n > 1
        End Function

        ' This method is called on the user interface thread.
        Private Sub CalculateCompleted(ByVal operationState As Object)
            Dim e As CalculatePrimeCompletedEventArgs = CType(operationState, CalculatePrimeCompletedEventArgs)
            Me.OnCalculatePrimeCompleted(e)
        End Sub

        '/ <summary>
        '/ This method is called on the user interface thread via the
        '/ AsyncOperation.Post method.
        '/ </summary>
        Private Sub ReportProgress(ByVal state As Object)
            Dim e As ProgressChangedEventArgs = CType(state, ProgressChangedEventArgs)
            Me.OnProgressChanged(e)
        End Sub

        Protected Sub OnCalculatePrimeCompleted(ByVal e As CalculatePrimeCompletedEventArgs)
            RaiseEvent CalculatePrimeCompleted(Me, e)
        End Sub

        Protected Sub OnProgressChanged(ByVal e As ProgressChangedEventArgs)
            RaiseEvent ProgressChanged(e)
        End Sub

        ' This is the method that's called from the
        ' Win32 thread pool. Marshal the call to the
        ' user interface thread using the asynchronous
        ' operation object.
        Private Sub CompletionMethod(ByVal calculateState As Object)

            ' The results are copied into the event args before the entry is removed, because
            ' asyncOp must not be used after PostOperationCompleted.
            Dim state As CalculatePrimeState = CType(calculateState, CalculatePrimeState)

            Dim asyncOp As AsyncOperation = state.asyncOp
            Dim completeArg As CalculatePrimeCompletedEventArgs = New CalculatePrimeCompletedEventArgs(state.numberToTest, state.firstDivisor, state.isPrime, state.ex, False, asyncOp.UserSuppliedState)

            Dim canceled As Boolean
            SyncLock Me.userStateToLifetime.SyncRoot
                ' The taskId is removed before the completion is posted, so the same id may be
                ' started again once the completion arrives.
                canceled = Me.userStateToLifetime(asyncOp.UserSuppliedState) IsNot asyncOp
                If Not canceled Then
                    Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
                End If
            End SyncLock

            ' End the task. The asyncOp object is responsible 
            ' for marshaling the call.
            If Not canceled Then
                asyncOp.PostOperationCompleted(onCompletedDelegate, completeArg)
            End If

            ' Note that after the call to OperationCompleted, 
            ' asyncOp is no longer usable, and any attempt to use it
            ' will cause and exception to be thrown.
        End Sub

    End Class

    ''' <summary>
    ''' Carries the worker's results to CompletionMethod. firstDivisor is 1 when no divisor was
    ''' found.
    ''' </summary>
    Class CalculatePrimeState
        Public numberToTest As Integer = 0
        Public firstDivisor As Integer = 1
        Public isPrime As Boolean = False
        Public asyncOp As AsyncOperation = Nothing
        Public ex As Exception = Nothing

        Public Sub New(ByVal numberToTest As Integer, ByVal firstDivisor As Integer, ByVal isPrime As Boolean, ByVal ex As Exception, ByVal asyncOp As AsyncOperation)
            Me.numberToTest = numberToTest
            Me.firstDivisor = firstDivisor
            Me.isPrime = isPrime
            Me.ex = ex
            Me.asyncOp = asyncOp
        End Sub
    End Class

    ''' <summary>
    ''' Progress args that also carry the prime just found.
    ''' </summary>
    Public Class CalculatePrimeProgressChangedEventArgs
        Inherits ProgressChangedEventArgs
        Private latestPrimeNumberValue As Integer = 1

        Public Sub New(ByVal latestPrime As Integer, ByVal progressPercentage As Integer, ByVal UserState As Object)
            MyBase.New(progressPercentage, UserState)
            latestPrimeNumberValue = latestPrime
        End Sub

        Public ReadOnly Property LatestPrimeNumber() As Integer
            Get
                Return latestPrimeNumberValue
            End Get
        End Property

    End Class

End Namespace
