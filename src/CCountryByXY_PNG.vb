' Maps a coordinate to a country name using raster images in which each pixel byte is a country
' code. The constructor scans a folder for CSV code tables and for image files whose names carry a
' table index, a priority and a bounding rectangle. It stores one slot per image in parallel
' arrays, ordered by ascending priority. CountryByXY walks those slots in that order and loads an
' image's pixels on its first hit, under that slot's own lock. It then converts the point to a
' pixel whose byte picks the result.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Imports System.Text.RegularExpressions

Public Class CCountryByXY_PNG
  Inherits CCountryByXY

  ''' <summary>
  ''' Highest slot index, or -1 when no image qualified, in which case the lookup loop runs zero
  ''' times.
  ''' </summary>
  Private _LastPng As Integer
  Private _Png() As String
  ''' <summary>
  ''' Every array below is indexed by the same slot number; several slots may share one code
  ''' dictionary when their names give the same table index.
  ''' </summary>
  Private _Countries() As Dictionary(Of Integer, String)
  Private _X1() As Double
  Private _Y1() As Double
  Private _X2() As Double
  Private _Y2() As Double
  ''' <summary>
  ''' Pixel edge coordinates per slot, one entry more than the pixel count, filled together with the
  ''' size and factors on first load.
  ''' </summary>
  Private _Xs()() As Double
  Private _Ys()() As Double
  Private _WidthMinus1() As Integer
  Private _HeightMinus1() As Integer
  Private _KoefX() As Double
  Private _KoefY() As Double
  Private _Lock() As Object
  ''' <summary>
  ''' Rows of pixel bytes per slot; it stays Nothing until loaded, and once it is set the other
  ''' per-slot values are ready.
  ''' </summary>
  Private _PixelYX()()() As Byte

  '  field i  => profil souboru
  Public Sub New(ByVal fc_Adresar As String)
    Dim i_Csvs As New Dictionary(Of Integer, Dictionary(Of Integer, String))
    ' Matches names like Countries^3.csv or Countries^3^anything.csv and captures the index 3.
    Dim i_RegexCsv As New Regex("^Countries\^(?<CsvIdx>\d+)(\^.*)?\.csv$")
    For Each i_SC As String In Directory.GetFiles(fc_Adresar, "Countries^*.csv")
      ' Any failure while reading one CSV, such as a non-numeric code or a line without ';', drops
      ' that whole file silently and the scan goes on.
      Try
        Dim i_Mh As Match = i_RegexCsv.Match(Path.GetFileName(i_SC))
        If i_Mh.Success Then
          Dim l_CsvIdx As Integer = CInt(i_Mh.Result("${CsvIdx}"))
          Dim l_Countries As New Dictionary(Of Integer, String)
          For Each i_Ln As String In File.ReadAllLines(i_SC)
            Dim i_Fd() As String = i_Ln.Split(";"c)
            ' Each line is code;name; a repeated code keeps the last name, and fields after the
            ' second are ignored.
            l_Countries(CInt(i_Fd(0))) = i_Fd(1)
          Next i_Ln
          ' When two files give the same index, the one enumerated later replaces the earlier.
          i_Csvs(l_CsvIdx) = l_Countries
        End If
      Catch
        ' nothing
      End Try
    Next i_SC

    Dim i_Prios As New SortedList(Of Integer, String)
    ' The name carries the table index, the priority and the rectangle X1, Y1, X2, Y2 as signed
    ' integers, e.g. Countries^3^10^-20^30^40^60.bin.
    Dim i_Regex As New Regex("^Countries\^(?<CsvIdx>\d+)\^(?<Prio>\d+)\^(?<X1>-?\d+)\^(?<Y1>-?\d+)\^(?<X2>-?\d+)\^(?<Y2>-?\d+)(\^.*)?\.bin$")
    For Each i_Bin As String In Directory.GetFiles(fc_Adresar, "Countries^*.bin")
      Dim i_Mh As Match = i_Regex.Match(Path.GetFileName(i_Bin))
      If i_Mh.Success Then
        Dim i_CsvIdx As Integer = CInt(i_Mh.Result("${CsvIdx}"))
        ' An image is skipped when its code table did not load or the file is empty.
        If i_Csvs.ContainsKey(i_CsvIdx) Then
          Dim i_Fi As New FileInfo(i_Bin)
          If i_Fi.Length > 0 Then
            Dim i_Prio As Integer = CInt(i_Mh.Result("${Prio}"))
            ' SortedList keeps priorities ascending; a repeated priority keeps only the last image
            ' seen with it.
            i_Prios(i_Prio) = i_Bin
          End If
        End If
      End If
    Next i_Bin

    Dim i_P As New List(Of String)
    Dim i_C As New List(Of Dictionary(Of Integer, String))
    Dim i_X1 As New List(Of Double)
    Dim i_Y1 As New List(Of Double)
    Dim i_X2 As New List(Of Double)
    Dim i_Y2 As New List(Of Double)
    Dim i_Xs As New List(Of Double())
    Dim i_Ys As New List(Of Double())
    Dim i_WidthMinus1 As New List(Of Integer)
    Dim i_HeightMinus1 As New List(Of Integer)
    Dim i_KoefX As New List(Of Double)
    Dim i_KoefY As New List(Of Double)
    Dim i_Lock As New List(Of Object)
    Dim i_Pixel As New List(Of Byte()())
    ' The name is matched again to recover the index and rectangle, and the pixel-dependent values
    ' start as placeholders.
    For Each i_File As String In i_Prios.Values
      Dim i_Mh As Match = i_Regex.Match(Path.GetFileName(i_File))
      i_P.Add(i_File)
      i_C.Add(i_Csvs.Item(CInt(i_Mh.Result("${CsvIdx}"))))
      i_X1.Add(CInt(i_Mh.Result("${X1}")))
      i_Y1.Add(CInt(i_Mh.Result("${Y1}")))
      i_X2.Add(CInt(i_Mh.Result("${X2}")))
      i_Y2.Add(CInt(i_Mh.Result("${Y2}")))
      i_Xs.Add(Nothing)
      i_Ys.Add(Nothing)
      i_WidthMinus1.Add(0)
      i_HeightMinus1.Add(0)
      i_KoefX.Add(0.0#)
      i_KoefY.Add(0.0#)
      ' A separate lock object per slot lets different images load at the same time.
      i_Lock.Add(New Object)
      i_Pixel.Add(Nothing)
    Next i_File
    _LastPng = i_P.Count - 1
    _Png = i_P.ToArray
    _Countries = i_C.ToArray
    _X1 = i_X1.ToArray
    _Y1 = i_Y1.ToArray
    _X2 = i_X2.ToArray
    _Y2 = i_Y2.ToArray
    _Xs = i_Xs.ToArray
    _Ys = i_Ys.ToArray
    _WidthMinus1 = i_WidthMinus1.ToArray
    _HeightMinus1 = i_HeightMinus1.ToArray
    _KoefX = i_KoefX.ToArray
    _KoefY = i_KoefY.ToArray
    _Lock = i_Lock.ToArray
    _PixelYX = i_Pixel.ToArray
  End Sub

  Public Overrides Function CountryByXY(ByVal fn_X As Single, ByVal fn_Y As Single) As String
    ' Nothing is passed for the ByRef bounds, so the cell rectangle goes into temporaries and is
    ' dropped.
    Return CountryByXY(fn_X, fn_Y, Nothing, Nothing, Nothing, Nothing)
  End Function

  Public Overrides Function CountryByXY(ByVal fn_X As Single, ByVal fn_Y As Single, _
                                          ByRef fn_ConstAreaX1 As Single, _
                                          ByRef fn_ConstAreaY1 As Single, _
                                          ByRef fn_ConstAreaX2 As Single, _
                                          ByRef fn_ConstAreaY2 As Single) As String
    ' The first slot whose rectangle contains the point, edges included, decides the result, even
    ' when that result is Nothing; later slots are not tried.
    For l_I As Integer = 0 To _LastPng
      If fn_Y >= _Y1(l_I) AndAlso fn_X >= _X1(l_I) AndAlso _
         fn_Y <= _Y2(l_I) AndAlso fn_X <= _X2(l_I) Then
        ' The unlocked test skips locking once loaded, and the second test inside the lock stops
        ' two threads from both decoding the image.
        If _PixelYX(l_I) Is Nothing Then
          SyncLock _Lock(l_I)
            If _PixelYX(l_I) Is Nothing Then
              Dim l_P As New CPng(_Png(l_I))
              _WidthMinus1(l_I) = l_P.PixelYX(0).Length - 1
              _HeightMinus1(l_I) = l_P.PixelYX.Length - 1
              ' Pixels per coordinate unit; e.g. 100 pixels across X1 = 0 to X2 = 10 gives 10.
              _KoefX(l_I) = l_P.PixelYX(0).Length / (_X2(l_I) - _X1(l_I))
              _KoefY(l_I) = l_P.PixelYX.Length / (_Y2(l_I) - _Y1(l_I))
              ' Pixel k spans Xs(k) to Xs(k + 1); Ys runs downward from Y2 because row 0 is the
              ' top row.
              Dim l_Xs(l_P.PixelYX(0).Length) As Double
              For l_K As Integer = 0 To l_P.PixelYX(0).Length
                l_Xs(l_K) = _X1(l_I) + l_K * (_X2(l_I) - _X1(l_I)) / l_P.PixelYX(0).Length
              Next l_K
              _Xs(l_I) = l_Xs
              Dim l_Ys(l_P.PixelYX.Length) As Double
              For l_K As Integer = 0 To l_P.PixelYX.Length
                l_Ys(l_K) = _Y2(l_I) - l_K * (_Y2(l_I) - _Y1(l_I)) / l_P.PixelYX.Length
              Next l_K
              _Ys(l_I) = l_Ys
              ' Published last, so a thread that sees the pixels also sees the factors and edges.
              Threading.Volatile.Write(_PixelYX(l_I), l_P.PixelYX)
            End If
          End SyncLock
        End If
        ' With the example above, X = 2.37 gives Floor(23.7) = 23, and X = X2 gives 100, which the
        ' clamp pulls back to 99.
        Dim l_IdxX As Integer = CInt(Math.Floor((fn_X - _X1(l_I)) * _KoefX(l_I)))
        l_IdxX = Math.Max(l_IdxX, 0)
        l_IdxX = Math.Min(l_IdxX, _WidthMinus1(l_I))
        Dim l_IdxY As Integer = CInt(Math.Floor((_Y2(l_I) - fn_Y) * _KoefY(l_I)))
        l_IdxY = Math.Max(l_IdxY, 0)
        l_IdxY = Math.Min(l_IdxY, _HeightMinus1(l_I))
        Dim i_B As Byte = _PixelYX(l_I)(l_IdxY)(l_IdxX)
        Select Case i_B
          ' Bytes 0 and &HFE end the whole search with Nothing and leave the ByRef bounds
          ' unchanged.
          Case &H0, &HFE
            Return Nothing
        End Select
        ' The bounds returned are the rectangle covered by the chosen pixel; Ys decreases, so the
        ' row's lower edge is at index l_IdxY + 1.
        fn_ConstAreaX1 = CSng(_Xs(l_I)(l_IdxX))
        fn_ConstAreaY1 = CSng(_Ys(l_I)(l_IdxY + 1))
        fn_ConstAreaX2 = CSng(_Xs(l_I)(l_IdxX + 1))
        fn_ConstAreaY2 = CSng(_Ys(l_I)(l_IdxY))
        If i_B = &HFF Then
          Return NoCountry
        Else
          ' Any other byte is looked up in the slot's code table; a byte with no entry makes the
          ' dictionary throw KeyNotFoundException.
          Return _Countries(l_I)(i_B)
        End If
      End If
    Next l_I
    Return Nothing
  End Function

End Class

''' <summary>
''' Holds an image as rows of bytes, PixelYX(row)(column), read from or written to an image file.
''' </summary>
Public Class CPng
  Public PixelYX()() As Byte
  Private _Pal(,) As Integer = {{100, 100, 100}, {124, 124, 124}, {160, 160, 160}, _
                                {245, 56, 0}, {0, 88, 245}, {104, 68, 245}, {216, 0, 204}, {228, 0, 88}, {0, 168, 0}, {228, 92, 16}, _
                                {172, 124, 0}, {0, 184, 0}, {0, 120, 245}, {0, 136, 136}, {60, 188, 245}, {104, 136, 245}, _
                                {152, 120, 245}, {245, 120, 245}, {245, 88, 152}, {245, 120, 88}, {245, 160, 68}, {245, 184, 0}, _
                                {184, 245, 24}, {88, 216, 84}, {88, 245, 152}, {0, 82, 196}, {124, 158, 185}, {116, 184, 145}, _
                                {245, 184, 245}, {245, 164, 192}, {200, 188, 156}, {245, 224, 168}, {225, 196, 105}, {196, 225, 100}}

  Public Sub New(ByVal fn_Sirka As Integer, ByVal fn_Vyska As Integer)
    ' Allocates a zero-filled grid of height rows, each width bytes long.
    ReDim PixelYX(0 To fn_Vyska - 1) : For l_K As Integer = 0 To fn_Vyska - 1 : ReDim PixelYX(l_K)(0 To fn_Sirka - 1) : Next l_K
  End Sub

  Public Sub New(ByVal fc_Cesta As String)
    Dim i_Bmp As Bitmap = CType(Image.FromFile(fc_Cesta), Bitmap)
    ' Width bytes are copied from each row, one byte per pixel, and rows are stepped by Stride
    ' because image rows may be padded.
    Dim i_BmpData As Imaging.BitmapData = i_Bmp.LockBits(New Rectangle(0, 0, i_Bmp.Width, i_Bmp.Height), Imaging.ImageLockMode.ReadWrite, i_Bmp.PixelFormat)
    Dim i_Ptr As IntPtr = i_BmpData.Scan0
    ReDim PixelYX(0 To i_Bmp.Height - 1)
    For l_K As Integer = 0 To i_Bmp.Height - 1
      ReDim PixelYX(l_K)(0 To i_Bmp.Width - 1)
      Marshal.Copy(i_Ptr, PixelYX(l_K), 0, i_Bmp.Width)
      i_Ptr = New IntPtr(i_Ptr.ToInt64 + i_BmpData.Stride)
    Next l_K
    i_Bmp.UnlockBits(i_BmpData)
    i_Bmp.Dispose()
  End Sub

  Public Sub Save(ByVal fc_Cesta As String)
    Dim i_Height As Integer = PixelYX.Length
    ' Width comes from row 0, so the grid needs at least one row and every row that long.
    Dim i_Width As Integer = PixelYX(0).Length
    Dim i_Bmp As New Bitmap(i_Width, i_Height, Imaging.PixelFormat.Format8bppIndexed)
    Dim i_Pp As System.Drawing.Imaging.ColorPalette = i_Bmp.Palette
    ' Entries 1 to 253 cycle through the 34 table rows and add the cycle number to each component;
    ' e.g. l_K = 35 gives cycle 1 and row 0.
    For l_K As Integer = 1 To 253
      Dim l1 As Integer = (l_K - 1) \ (_Pal.GetUpperBound(0) + 1)
      Dim l2 As Integer = (l_K - 1) Mod (_Pal.GetUpperBound(0) + 1)
      i_Pp.Entries(l_K) = Color.FromArgb(_Pal(l2, 0) + l1, _Pal(l2, 1) + l1, _Pal(l2, 2) + l1)
    Next l_K
    i_Pp.Entries(0) = Color.White
    i_Pp.Entries(254) = Color.FromArgb(254, 254, 254)
    i_Pp.Entries(255) = Color.Black
    ' Bitmap.Palette returns a copy, so the edited entries take effect only when assigned back.
    i_Bmp.Palette = i_Pp
    Dim i_BmpData As Imaging.BitmapData = i_Bmp.LockBits(New Rectangle(0, 0, i_Bmp.Width, i_Bmp.Height), Imaging.ImageLockMode.ReadWrite, i_Bmp.PixelFormat)
    Dim i_Ptr As IntPtr = i_BmpData.Scan0
    For l_K As Integer = 0 To i_BmpData.Height - 1
      Marshal.Copy(PixelYX(l_K), 0, i_Ptr, i_Bmp.Width)
      i_Ptr = New IntPtr(i_Ptr.ToInt64 + i_BmpData.Stride)
    Next l_K
    i_Bmp.UnlockBits(i_BmpData)
    i_Bmp.Save(fc_Cesta)
    i_Bmp.Dispose()
  End Sub
End Class
