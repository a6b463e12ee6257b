''' <summary>
''' Limits how many events may occur within a sliding time window. init sets the limit and the
''' window in seconds and creates the timestamp list, so it must run before insert. insert stores
''' the current time and drops timestamps older than the window from the front. It returns False
''' once the remaining count reaches the limit.
''' </summary>
Public Class ErrorStopper


    Private nb_events As Integer = 0
    Private nb_seconds As Integer = 0
    Private myStack As ArrayList

    Public Sub New()

    End Sub

    Public Function insert() As Boolean
        Dim result As Boolean = True


        Dim evtime As New Date()
        evtime = Now

        myStack.Add(evtime)

        Dim loopCounter As Integer
        Dim keepEvent As Date


        For loopCounter = myStack.Count To 1 Step -1

            keepEvent = myStack.Item(0)

            If (DateAdd(DateInterval.Second, nb_seconds, keepEvent) < Now) Then
                myStack.RemoveAt(0)
            End If

        Next

        If myStack.Count >= nb_events Then
            result = False
        End If

        Return result

    End Function

    Public Sub init(ByVal numberOfEvents As Integer, ByVal periodInSeconds As Integer)
        nb_events = numberOfEvents
        nb_seconds = periodInSeconds

        myStack = New ArrayList()

    End Sub

End Class
