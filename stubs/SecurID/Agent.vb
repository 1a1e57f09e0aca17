' Stand-in for the SecurID authentication agent and its authentication server, a sign-in service
' that can't be had here: it runs in process, reads its token users from securid-users.txt beside
' it, computes every answer from them, and keeps in memory each PIN that is set.
Namespace SecurID

    Public Enum AgentResult
        Granted
        Denied
        NextCodeRequired
        NewPinRequired
        PinAccepted
        PinRejected
    End Enum

    ''' <summary>
    ''' Each authentication runs on a handle from Open until Close. An unknown or closed handle,
    ''' or one that does not wait for the call made on it, is denied.
    ''' </summary>
    Public Class Agent

        Public Const PinRule As String = "A PIN has 4 to 8 digits."

        Private Class TokenUser
            Public Pin, TokenCode, NextCode As String
            Public UserChoosesPin As Boolean
        End Class

        Private Class HandleState
            Public User As TokenUser
            Public Waiting As AgentResult = AgentResult.Granted
            Public GeneratedPin As String
        End Class

        Private Shared ReadOnly Users As Dictionary(Of String, TokenUser) = LoadUsers()
        Private Shared ReadOnly OpenHandles As New Dictionary(Of Integer, HandleState)()
        Private Shared ReadOnly Generator As New Random()
        Private Shared LastHandle As Integer

        Private Shared Function LoadUsers() As Dictionary(Of String, TokenUser)
            Dim folder As String = Path.GetDirectoryName(New Uri(GetType(Agent).Assembly.CodeBase).LocalPath)
            Dim result As New Dictionary(Of String, TokenUser)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In File.ReadAllLines(Path.Combine(folder, "securid-users.txt"))
                Dim f As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length < 5 OrElse f(0).StartsWith("#") Then Continue For
                result(f(0)) = New TokenUser With {.Pin = NoneIfDash(f(1)), .TokenCode = f(2),
                    .NextCode = NoneIfDash(f(3)), .UserChoosesPin = f(4) = "user"}
            Next
            Return result
        End Function

        Private Shared Function NoneIfDash(ByVal value As String) As String
            Return If(value = "-", Nothing, value)
        End Function

        ''' <summary>The handle's state when it waits for the given step, else Nothing.</summary>
        Private Shared Function Find(ByVal handle As Integer, ByVal waiting As AgentResult) As HandleState
            Dim state As HandleState = Nothing
            If OpenHandles.TryGetValue(handle, state) AndAlso state.Waiting = waiting Then Return state
            Return Nothing
        End Function

        Public Shared Function Open() As Integer
            SyncLock OpenHandles
                LastHandle += 1
                OpenHandles(LastHandle) = New HandleState()
                Return LastHandle
            End SyncLock
        End Function

        ''' <summary>
        ''' Checks a passcode: the PIN followed by the token code, or the token code alone for a
        ''' user in new-PIN mode.
        ''' </summary>
        Public Shared Function Check(ByVal handle As Integer, ByVal userName As String, ByVal passcode As String) As AgentResult
            SyncLock OpenHandles
                Dim state As HandleState = Find(handle, AgentResult.Granted)
                Dim user As TokenUser = Nothing
                If state Is Nothing OrElse Not Users.TryGetValue(userName, user) OrElse
                   passcode <> user.Pin & user.TokenCode Then Return AgentResult.Denied
                state.User = user
                If user.Pin Is Nothing Then
                    state.Waiting = AgentResult.NewPinRequired
                ElseIf user.NextCode IsNot Nothing Then
                    state.Waiting = AgentResult.NextCodeRequired
                Else
                    state.Waiting = AgentResult.Denied
                    Return AgentResult.Granted
                End If
                Return state.Waiting
            End SyncLock
        End Function

        ''' <summary>One try at the next token code after Check asked for it.</summary>
        Public Shared Function NextCode(ByVal handle As Integer, ByVal code As String) As AgentResult
            SyncLock OpenHandles
                Dim state As HandleState = Find(handle, AgentResult.NextCodeRequired)
                If state Is Nothing Then Return AgentResult.Denied
                state.Waiting = AgentResult.Denied
                Return If(code = state.User.NextCode, AgentResult.Granted, AgentResult.Denied)
            End SyncLock
        End Function

        Public Shared Function UserMayChoosePin(ByVal handle As Integer) As Boolean
            SyncLock OpenHandles
                Dim state As HandleState = Find(handle, AgentResult.NewPinRequired)
                Return state IsNot Nothing AndAlso state.User.UserChoosesPin
            End SyncLock
        End Function

        ''' <summary>A new PIN of six digits, the one that SetPin then takes from a user who may not choose.</summary>
        Public Shared Function GeneratePin(ByVal handle As Integer) As String
            SyncLock OpenHandles
                Dim state As HandleState = Find(handle, AgentResult.NewPinRequired)
                If state Is Nothing Then Return Nothing
                state.GeneratedPin = Generator.Next(0, 1000000).ToString("000000")
                Return state.GeneratedPin
            End SyncLock
        End Function

        Public Shared Function SetPin(ByVal handle As Integer, ByVal pin As String) As AgentResult
            SyncLock OpenHandles
                Dim state As HandleState = Find(handle, AgentResult.NewPinRequired)
                If state Is Nothing Then Return AgentResult.Denied
                If pin Is Nothing OrElse Not Regex.IsMatch(pin, "^[0-9]{4,8}$") OrElse
                   (Not state.User.UserChoosesPin AndAlso pin <> state.GeneratedPin) Then Return AgentResult.PinRejected
                state.User.Pin = pin
                state.Waiting = AgentResult.Denied
                Return AgentResult.PinAccepted
            End SyncLock
        End Function

        Public Shared Sub Close(ByVal handle As Integer)
            SyncLock OpenHandles
                OpenHandles.Remove(handle)
            End SyncLock
        End Sub

    End Class

End Namespace
