' Holds the app's shared paths, fonts, hit rectangles and drawing attributes, plus helpers that
' read and write "key=value" files. INIT must run first because every path is built on AppPath.
' ReadXY then loads a screen's fonts and rectangles through ReadFromINI, which keeps the last
' file's lines in IniCache. SaveToINI rewrites matching key lines and empties that cache.
' XYTopology tests a point against the rectangles ReadXY loaded.
Imports System.IO
Imports System.Drawing.Imaging

Module CORE

    Public AppPath As String
    Public ImgPath As String
    Public ARTPath As String
    Public HomeDir As String
    Public TMPVar As String

    ''' <summary>
    ''' x, xx, y and yy hold rectangle n as its left, right, top and bottom edges; ReadXY fills them
    ''' and XYTopology reads them.
    ''' </summary>
    Public x() As Integer
    Public y() As Integer
    Public xx() As Integer
    Public yy() As Integer

    ''' <summary>
    ''' Element 0 names the file whose lines fill elements 1 onward.
    ''' </summary>
    Public IniCache(0) As String

    ''' <summary>
    ''' INIT sets indexes 0 and 1; ReadXY replaces 0 to 4 from the conf file and resizes the array
    ''' as it goes.
    ''' </summary>
    Public FontSize(4) As Font

    Public C_Black As New SolidBrush(Color.Black)
    Public C_White As New SolidBrush(Color.White)


    Sub INIT()

        On Error Resume Next

        ' The body runs only while AppPath is unset, so later calls do nothing.
        If AppPath = Nothing Then

            AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
            AppPath = AppPath.Substring(0, AppPath.Length - 3)

            '-Nokia 5530 res
            If Screen.PrimaryScreen.Bounds.Width > 479 Then

                ' Screens 480 pixels wide or wider get smaller font sizes than narrower screens.
                FontSize(0) = New Font("Arial", 5, FontStyle.Regular)
                FontSize(1) = New Font("Arial", 6, FontStyle.Bold)

            Else
                FontSize(0) = New Font("Arial", 9, FontStyle.Regular)
                FontSize(1) = New Font("Arial", 8, FontStyle.Bold)
            End If

            ' The user file gives three lines in order: TMPVar, HomeDir, ARTPath. Under On Error
            ' Resume Next, a missing file leaves them unset.
            Dim f As StreamReader = File.OpenText(AppPath & "tmp\user")
            TMPVar = f.ReadLine
            HomeDir = f.ReadLine
            ARTPath = f.ReadLine
            f.Close()

            ' Pixels of exactly this color become transparent wherever m_mattr is passed to
            ' DrawImage.
            m_mattr.SetColorKey(Color.FromArgb(255, 0, 206), Color.FromArgb(255, 0, 206))

        End If

    End Sub

    Sub ReadXY(ByVal app As String, ByVal ixy As Integer)


        On Error Resume Next


        Dim i As Integer


        ' A name containing a backslash is used as given, and font loading is skipped.
        If InStr(app, "\") Then
            '-usr\exit
        Else
            ImgPath = AppPath & "usr\" & app & "\"
            app = AppPath & "usr\" & app & ".conf"

            For i = 0 To 4
                ' Each fontN entry is "name,size,style", with style as a FontStyle number; for
                ' example, "Arial,8,1" gives 8-point bold Arial.
                Dim fontLine As String = ReadFromINI(app, "font" & i)
                Dim fontFields As String() = fontLine.Split(",")

                FontSize(i) = New Font(fontFields(0), CInt(fontFields(1)), CType(CInt(fontFields(2)), FontStyle))
                ' Sets the upper bound to i + 1, so after the loop the array has six elements.
                ReDim Preserve FontSize(i + 1)

            Next
        End If


        If IO.File.Exists(app) Then

            ' Sizes all four arrays to ixy + 1 entries and keeps their earlier values.
            ReDim Preserve x(ixy), xx(ixy), y(ixy), yy(ixy)


            For i = 0 To ixy


                ' Zeroing first means an entry that is missing or fails to parse leaves an empty
                ' rectangle, because errors resume at the next line.
                x(i) = 0
                xx(i) = 0
                y(i) = 0
                yy(i) = 0

                ' Each xyN entry is "x,xx,y,yy"; for example, "10,100,20,60" gives left 10, right
                ' 100, top 20 and bottom 60.
                Dim xyLine As String = ReadFromINI(app, "xy" & i)
                Dim xyFields() As String = xyLine.Split(",")

                x(i) = xyFields(0)
                xx(i) = xyFields(1)
                y(i) = xyFields(2)
                yy(i) = xyFields(3)

            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns the text after "Key=" on the line of sFile whose key matches, or an empty string
    ''' when none matches. A hit in the cached lines of the same file returns at once. Otherwise the
    ''' file is read line by line, each line is stored in IniCache from index 1, and the last
    ''' matching line wins.
    ''' </summary>
    Function ReadFromINI(ByRef sFile As String, ByRef Key As String) As String
        Dim cadena As String
        Dim devolucion As String
        Dim x As Integer

        Try
            If IniCache(0) = sFile Then
                For x = 1 To IniCache.Length

                    If IniCache(x).Substring(0, IniCache(x).IndexOf("=")) = Key Then
                        Return IniCache(x).Replace(Key & "=", "")
                    End If
                Next
            Else
                ' A different file resets the cache to just its name in element 0.
                ReDim Preserve IniCache(0)
                IniCache(0) = sFile
            End If
        Catch ex As Exception
        End Try


        devolucion = ""

        Dim fichero As StreamReader
        fichero = File.OpenText(sFile)

        Try
            x = 1

            Do While fichero.Peek <> -1
                cadena = fichero.ReadLine()

                Try
                    ' A line without "=" throws here, so it is skipped for matching but still
                    ' cached.
                    If cadena.Substring(0, cadena.IndexOf("=")) = Key Then
                        devolucion = cadena.Replace(Key & "=", "")
                    End If
                Catch ex As Exception
                End Try

                ReDim Preserve IniCache(x)
                IniCache(x) = cadena

                x = x + 1
            Loop
            fichero.Close()

        Catch ex As Exception
            fichero.Close()
            MessageBox.Show("READ " & sFile & ":" & ex.Message)
        End Try

        Return devolucion

    End Function

    ''' <summary>
    ''' Value holds "key=value" pairs joined by ":", such as "a=1:b=2". If Value is empty, the pairs
    ''' pending in IniValues are used.
    ''' </summary>
    Public Sub SaveToINI(ByVal File As String, Optional ByVal Value As String = "")

        On Error Resume Next


        Dim c As Integer
        Dim a() As String
        Dim s As New System.IO.StreamReader(New System.IO.FileInfo(File).FullName)
        Dim v() As String
        Dim j As System.IO.StreamWriter
        Dim x As Integer
        Dim k As System.IO.StreamWriter

        If Value = "" Then
            v = IniValues.Split(":")
        Else
            v = Value.Split(":")
        End If


        ' Every line goes into a; the loop stops when ReadLine returns Nothing, which stays as the
        ' last element.
        ReDim a(0)
        a(0) = s.ReadLine()

        Do Until a(c) Is Nothing
            ReDim Preserve a(a.Length)
            c = (c + 1)
            a(c) = s.ReadLine
        Loop
        s.Close()


        If IO.File.Exists(File) Then

            j = System.IO.File.CreateText(File)
            For c = 0 To a.Length

                ' Empty lines are dropped, since an empty string compares equal to Nothing.
                If a(c) <> Nothing Then
                    For x = 0 To v.Length

                        ' A line is replaced when its key matches a pair's key. Pairs with keys
                        ' not already in the file are not added here, nor pairs with no "=".
                        If a(c).Split("=")(0) & "=" = v(x).Substring(0, v(x).IndexOf("=") + 1) Then
                            a(c) = v(x)
                        End If

                    Next
                    j.WriteLine(a(c))

                End If

            Next
            j.Close()
        Else

            ' A new file gets one line per pair.
            k = System.IO.File.CreateText(File)
            For x = 0 To v.Length
                k.WriteLine(v(x))
            Next
            k.Close()
        End If

        ' Clears the pending pairs, so the next call with no Value starts empty.
        IniValues = ""
        ' Empties ReadFromINI's cache, so it reads the saved lines.
        ReDim IniCache(0)

    End Sub
    ''' <summary>
    ''' Pairs queued as "key=value:key=value" for a later SaveToINI call made without Value.
    ''' </summary>
    Public IniValues As String

    Public Function RandomString(ByVal size As Integer, ByVal lowerCase As Boolean) As String


        Dim builder As New System.Text.StringBuilder()

        Dim random As New Random()
        Dim ch As Char

        For i As Integer = 0 To size - 1
            ' The result falls in 65 to 90, the codes of A to Z; for example, a draw of 0.5 gives
            ' 78, which is "N".
            ch = Convert.ToChar(Convert.ToInt32(Math.Floor(26 * random.NextDouble() + 65)))
            builder.Append(ch)
        Next


        If lowerCase Then
            Return builder.ToString().ToLower()
        End If
        Return builder.ToString()

    End Function

    ''' <summary>
    ''' Appends the text to var\app.log under AppPath. WriteLine plus vbCrLf leaves a blank line
    ''' after each entry, and any failure is ignored.
    ''' </summary>
    Sub WriteLog(ByVal _t As String)
        Try
            Dim lg As System.IO.StreamWriter = System.IO.File.AppendText(AppPath & "var\app.log")
            lg.WriteLine(_t & vbCrLf)
            lg.Close()
        Catch ex As Exception

        End Try
    End Sub

    Public _X As Integer
    Public DragOffsetY As Integer
    Public _i As Integer
    Public _z As Integer
    Public _txt As String
    ''' <summary>
    ''' Baloon1 sets this to False when tapped.
    ''' </summary>
    Public Dragging As Boolean

    ''' <summary>
    ''' True only when the point lies strictly inside rectangle n, since points on an edge count as
    ''' outside. With rectangle 10,100,20,60, point (50,30) is inside but (10,30) is not.
    ''' </summary>
    Function XYTopology(ByRef x As Integer, ByRef y As Integer, ByRef n As Integer) As Boolean

        If x > CORE.x(n) And x < xx(n) And (y > CORE.y(n) And y < yy(n)) Then

            Return True
        Else

            Return False

        End If

    End Function
    ''' <summary>
    ''' INIT sets this color key; Baloon1 declares its own attributes with the same key.
    ''' </summary>
    Public m_mattr As New ImageAttributes


End Module
