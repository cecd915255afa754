Imports System.Drawing

''' <summary>
''' Finds the country at a point: X is longitude and Y latitude. Nothing means no answer.
''' </summary>
Public MustInherit Class CCountryByXY

  ''' <summary>
  ''' The point lies in no country (map byte FF).
  ''' </summary>
  Public Const NoCountry As String = "-"

  Public MustOverride Function CountryByXY(ByVal fn_X As Single, ByVal fn_Y As Single) As String

  Public MustOverride Function CountryByXY(ByVal fn_X As Single, ByVal fn_Y As Single, _
                                           ByRef fn_ConstAreaX1 As Single, _
                                           ByRef fn_ConstAreaY1 As Single, _
                                           ByRef fn_ConstAreaX2 As Single, _
                                           ByRef fn_ConstAreaY2 As Single) As String

  ''' <summary>
  ''' One CountryByXY(x, y) a point, in the order of the points.
  ''' </summary>
  Public Overridable Function CountryByXY(ByVal fo_Ps As IList(Of PointF)) As IList(Of String)
    Dim i_Return As New List(Of String)
    For Each i_P As PointF In fo_Ps
      i_Return.Add(CountryByXY(i_P.X, i_P.Y))
    Next i_P
    Return i_Return
  End Function

End Class
