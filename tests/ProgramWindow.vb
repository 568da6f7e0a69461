' Test helper: starts the real program (mono SQLFacts.exe) in a folder of its own on the X display
' and works its window as a person would: xdotool clicks and keys, the clipboard (xclip) to read a
' text box or a message box, the screen's pixels to see a tick or a locked box.
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Drawing
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend NotInheritable Class ProgramWindow
    Implements IDisposable

    ' The stand-in and its login for tries, as stubs/start makes them.
    Friend Const Server As String = "localhost"
    Friend Const Account As String = "sqlfacts"
    Friend Const Password As String = "Facts-2026"

    ' MyWindow's controls, where its designer places them.
    Friend Shared ReadOnly ToolBox As New Rectangle(90, 30, 196, 20)
    Friend Shared ReadOnly ServerBox As New Rectangle(90, 60, 196, 20)
    Friend Shared ReadOnly WindowsTick As New Rectangle(93, 88, 192, 17)
    Friend Shared ReadOnly AccountBox As New Rectangle(90, 110, 196, 20)
    Friend Shared ReadOnly PasswordBox As New Rectangle(90, 140, 196, 20)
    Friend Shared ReadOnly AccountTick As New Rectangle(292, 112, 17, 17)
    Friend Shared ReadOnly PasswordTick As New Rectangle(292, 142, 17, 17)
    Friend Shared ReadOnly DatabaseList As New Rectangle(90, 176, 214, 21)
    Friend Shared ReadOnly RunButton As New Rectangle(90, 210, 214, 24)

    Private Const NothingCopied As String = "(nothing copied)"

    Friend ReadOnly Folder As String
    Private objProgram As Process
    Private strWindow As String
    Private intLeft, intTop As Integer
    Private dblScaleX, dblScaleY As Double

    ''' <summary>A folder holding the built program and its default tool, and nothing else.</summary>
    Friend Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "sqlfacts-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        For Each strFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            Dim strName As String = Path.GetFileName(strFile)
            If strName = "SQLFacts.exe" OrElse strName = "SQLFacts.sql" OrElse strName.StartsWith("System.") Then
                File.Copy(strFile, Path.Combine(Folder, strName))
            End If
        Next
    End Sub

    Friend ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Folder, "SQLFacts.dat")
        End Get
    End Property

    ' Writes the settings file in the order of MyWindow.SaveSettings.
    Friend Sub SaveSettings(ByVal Windows As Boolean, ByVal AccountTicked As Boolean, ByVal PasswordTicked As Boolean, ByVal IndexPage As String, ByVal Tool As String, ByVal Database As String, ByVal SavedAccount As String, ByVal SavedPassword As String)
        File.WriteAllLines(SettingsFile, {CStr(Windows), CStr(AccountTicked), CStr(PasswordTicked), IndexPage, Tool, Server, Database, SavedAccount, SavedPassword})
    End Sub

    Friend Sub Launch()
        objProgram = Process.Start(New ProcessStartInfo("mono", "SQLFacts.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False})
    End Sub

    ''' <summary>Starts the program and waits for its window.</summary>
    Friend Function Start() As Boolean
        Launch()
        strWindow = WaitForWindow("SQLFacts by Evbetro", 30)
        If strWindow Is Nothing Then Return False
        Dim objValues As New Dictionary(Of String, Integer)
        For Each strLine As String In Run("xdotool", "getwindowgeometry --shell " & strWindow).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            objValues(strLine.Split("="c)(0)) = CInt(strLine.Split("="c)(1))
        Next
        intLeft = objValues("X")
        intTop = objValues("Y")
        dblScaleX = objValues("WIDTH") / 340
        dblScaleY = objValues("HEIGHT") / 268
        Return True
    End Function

    Friend Function WaitForExit(ByVal Seconds As Integer) As Boolean
        Return objProgram.WaitForExit(Seconds * 1000)
    End Function

    ' ------------------------------------------------------------------------------- Acting

    Friend Sub Click(ByVal Control As Rectangle)
        Run("xdotool", String.Format("mousemove {0} {1} click 1", ScreenX(Control.X + Control.Width \ 2), ScreenY(Control.Y + Control.Height \ 2)))
        Thread.Sleep(300)
    End Sub

    ' Clicks a check box on its box, where a person would.
    Friend Sub Tick(ByVal Control As Rectangle)
        Click(New Rectangle(Control.X, Control.Y, 12, Control.Height))
    End Sub

    Friend Sub TypeInto(ByVal Control As Rectangle, ByVal Text As String)
        Click(Control)
        Keys("ctrl+a BackSpace")
        Run("xdotool", "type --delay 20 """ & Text & """")
    End Sub

    Friend Sub Keys(ByVal Names As String)
        Run("xdotool", "windowfocus " & strWindow)
        Run("xdotool", "key --delay 50 " & Names)
        Thread.Sleep(300)
    End Sub

    ''' <summary>Enters the database list from the Tool box (Shift+Tab), and waits for it.</summary>
    Friend Sub EnterDatabaseList()
        Click(ToolBox)
        Keys("shift+Tab")
        Thread.Sleep(1500)
    End Sub

    ''' <summary>Answers the save dialog with a path, typed as a person would.</summary>
    Friend Function AnswerSaveDialog(ByVal IndexPage As String) As Boolean
        Dim strDialog As String = WaitForWindow("Save Tool Grids As HTML Pages", 20)
        If strDialog Is Nothing Then Return False
        Run("xdotool", "windowfocus " & strDialog)
        Run("xdotool", "type --delay 20 """ & IndexPage & """")
        Run("xdotool", "key Return")
        Return True
    End Function

    ''' <summary>The text of the next message box that the program shows, which is then closed.</summary>
    Friend Function Message(Optional ByVal Seconds As Integer = 30) As String
        Dim strBox As String = WaitForWindow("SQLFacts", Seconds)
        If strBox Is Nothing Then Return String.Empty
        Run("xdotool", "windowfocus " & strBox)
        Dim strText As String = Copied("ctrl+c")
        Run("xdotool", "key Return")
        Thread.Sleep(500)
        Return strText
    End Function

    ' ------------------------------------------------------------------------------- Seeing

    Friend Function TextOf(ByVal Control As Rectangle) As String
        Click(Control)
        Run("xdotool", "windowfocus " & strWindow)
        Return Copied("ctrl+a ctrl+c")
    End Function

    Friend Function IsTicked(ByVal Control As Rectangle) As Boolean
        Dim intCount As Integer = 0
        Using objShot As Bitmap = Shot(New Rectangle(Control.X, Control.Y, 14, Control.Height))
            For intX As Integer = 0 To objShot.Width - 1
                For intY As Integer = 0 To objShot.Height - 1
                    Dim objPixel As Color = objShot.GetPixel(intX, intY)
                    If CInt(objPixel.R) + objPixel.G + objPixel.B < 300 Then intCount += 1
                Next
            Next
        End Using
        Return intCount > 5
    End Function

    ''' <summary>A locked (disabled) box is drawn grey where an open one is white.</summary>
    Friend Function IsLocked(ByVal Control As Rectangle) As Boolean
        Using objShot As Bitmap = Shot(New Rectangle(Control.Right - 8, Control.Y + Control.Height \ 2, 1, 1))
            Return objShot.GetPixel(0, 0).ToArgb() <> Color.White.ToArgb()
        End Using
    End Function

    ''' <summary>Some pixels in the box's left half differ from its background at its right end.</summary>
    Friend Function HasText(ByVal Control As Rectangle) As Boolean
        Dim intCount As Integer = 0
        Using objShot As Bitmap = Shot(New Rectangle(Control.X + 3, Control.Y + 4, Control.Width - 8, Control.Height - 8))
            Dim objBack As Color = objShot.GetPixel(objShot.Width - 1, objShot.Height \ 2)
            For intX As Integer = 0 To objShot.Width \ 2
                For intY As Integer = 0 To objShot.Height - 1
                    Dim objPixel As Color = objShot.GetPixel(intX, intY)
                    If Math.Abs(CInt(objPixel.R) - objBack.R) + Math.Abs(CInt(objPixel.G) - objBack.G) + Math.Abs(CInt(objPixel.B) - objBack.B) > 100 Then intCount += 1
                Next
            Next
        End Using
        Return intCount > 5
    End Function

    ''' <summary>What the control looks like now, to compare with another time.</summary>
    Friend Function Picture(ByVal Control As Rectangle) As String
        Using objShot As Bitmap = Shot(Control), objStream As New MemoryStream
            objShot.Save(objStream, Imaging.ImageFormat.Bmp)
            Return Convert.ToBase64String(objStream.ToArray())
        End Using
    End Function

    Private Function Shot(ByVal Area As Rectangle) As Bitmap
        Dim intX As Integer = ScreenX(Area.X), intY As Integer = ScreenY(Area.Y)
        Dim objShot As New Bitmap(Math.Max(1, ScreenX(Area.Right) - intX), Math.Max(1, ScreenY(Area.Bottom) - intY))
        Using objGraphics As Graphics = Graphics.FromImage(objShot)
            objGraphics.CopyFromScreen(intX, intY, 0, 0, objShot.Size)
        End Using
        Return objShot
    End Function

    Private Function ScreenX(ByVal X As Integer) As Integer
        Return intLeft + CInt(X * dblScaleX)
    End Function

    Private Function ScreenY(ByVal Y As Integer) As Integer
        Return intTop + CInt(Y * dblScaleY)
    End Function

    ' Presses the keys that copy and reads the clipboard; what it held before does not count.
    Private Shared Function Copied(ByVal Names As String) As String
        Using objMark As Process = Process.Start(New ProcessStartInfo("xclip", "-i -selection clipboard") With {.UseShellExecute = False, .RedirectStandardInput = True})
            objMark.StandardInput.Write(NothingCopied)
            objMark.StandardInput.Close()
            objMark.WaitForExit(5000)
        End Using
        Run("xdotool", "key --delay 50 " & Names)
        Thread.Sleep(300)
        Dim strText As String = Run("xclip", "-o -selection clipboard")
        Return If(strText = NothingCopied, String.Empty, strText)
    End Function

    Private Shared Function WaitForWindow(ByVal Name As String, ByVal Seconds As Integer) As String
        Dim objClock As Stopwatch = Stopwatch.StartNew()
        Do While objClock.Elapsed.TotalSeconds < Seconds
            Dim strFound As String = Run("xdotool", "search --name ""^" & Name & "$""").Trim()
            If strFound <> String.Empty Then
                Thread.Sleep(500)
                Return strFound.Split(ControlChars.Lf)(0)
            End If
            Thread.Sleep(250)
        Loop
        Return Nothing
    End Function

    Private Shared Function Run(ByVal Command As String, ByVal Arguments As String) As String
        Using objRun As Process = Process.Start(New ProcessStartInfo("timeout", "10 " & Command & " " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim strOutput As String = objRun.StandardOutput.ReadToEnd()
            objRun.WaitForExit()
            Return strOutput
        End Using
    End Function

    ' ------------------------------------------------------------------------------- The server

    ''' <summary>Runs SQL on the stand-in as the login for tries: the first column of its first result.</summary>
    Friend Shared Function Query(ByVal Database As String, ByVal SQL As String) As List(Of String)
        Dim objValues As New List(Of String)
        Using objConnection As New SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";UID=" & Account & ";PWD=" & Password & ";Pooling=False")
            objConnection.Open()
            Using objCommand As New SqlCommand(SQL, objConnection), objReader As SqlDataReader = objCommand.ExecuteReader()
                Do While objReader.Read()
                    objValues.Add(objReader(0).ToString())
                Loop
            End Using
        End Using
        Return objValues
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If objProgram IsNot Nothing AndAlso Not objProgram.HasExited Then
            objProgram.Kill()
            objProgram.WaitForExit(5000)
        End If
        Directory.Delete(Folder, True)
    End Sub

End Class
