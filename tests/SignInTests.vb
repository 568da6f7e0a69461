' The sign-in mode rules of MyWindow's check boxes.
Public Class SignInTests

    <Fact>
    Public Sub WindowsAuthenticationClearsAndLocksAccountAndPassword()
        Using objWindow As New ProgramWindow()
            Assert.True(objWindow.Start())
            ' At start-up the Windows tick is set, so both boxes are locked until it is ticked
            ' again.
            Assert.True(objWindow.IsLocked(AccountBox))
            Assert.True(objWindow.IsLocked(PasswordBox))

            objWindow.Tick(WindowsTick)
            Assert.False(objWindow.IsLocked(AccountBox))
            Assert.False(objWindow.IsLocked(PasswordBox))
            objWindow.TypeInto(AccountBox, "reader")
            objWindow.TypeInto(PasswordBox, "secret")
            ' This leaves text in both boxes and, since ticking the password also ticks the
            ' account, both ticks set, all of which the next Windows tick must clear.
            objWindow.Tick(PasswordTick)

            objWindow.Tick(WindowsTick)
            Assert.True(objWindow.IsLocked(AccountBox))
            Assert.True(objWindow.IsLocked(PasswordBox))
            Assert.False(objWindow.HasText(AccountBox))
            Assert.False(objWindow.HasText(PasswordBox))
            Assert.False(objWindow.IsTicked(AccountTick))
            Assert.False(objWindow.IsTicked(PasswordTick))
        End Using
    End Sub

    <Fact>
    Public Sub TickingPasswordTicksAccountAndUntickingAccountUnticksPassword()
        Using objWindow As New ProgramWindow()
            Assert.True(objWindow.Start())
            objWindow.Tick(WindowsTick)

            objWindow.Tick(PasswordTick)
            Assert.True(objWindow.IsTicked(AccountTick))
            Assert.True(objWindow.IsTicked(PasswordTick))

            objWindow.Tick(AccountTick)
            Assert.False(objWindow.IsTicked(AccountTick))
            Assert.False(objWindow.IsTicked(PasswordTick))

            ' Ticking the account alone leaves the password unticked, so the link runs only from
            ' password up to account when ticking and from account down to password when
            ' unticking.
            objWindow.Tick(AccountTick)
            Assert.True(objWindow.IsTicked(AccountTick))
            Assert.False(objWindow.IsTicked(PasswordTick))
        End Using
    End Sub

End Class
