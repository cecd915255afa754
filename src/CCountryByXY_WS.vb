' Answers the same country lookups by calling a remote web service instead of reading local
' images. Each call builds a new auth token valid for one day from now. Batch lookups are sent in
' chunks of at most _MaxBatchSize points, and their answers are joined in input order.
Imports System.Drawing

Public Class CCountryByXY_WS
  Inherits CCountryByXY

  Private Const _MaxBatchSize As Integer = 400
  Private _WS As CountryByXYWS.CountryByXY

  Public Sub New(ByVal fc_WebServiceURL As String)
    _WS = New CountryByXYWS.CountryByXY
    _WS.Url = fc_WebServiceURL
  End Sub

  Public Overrides Function CountryByXY(ByVal fn_X As Single, ByVal fn_Y As Single) As String
    Return _WS.SinglePoint(_AuthToken(), fn_X, True, fn_Y, True)
  End Function

  Public Overrides Function CountryByXY(ByVal fn_X As Single, ByVal fn_Y As Single, _
                                          ByRef fn_ConstAreaX1 As Single, _
                                          ByRef fn_ConstAreaY1 As Single, _
                                          ByRef fn_ConstAreaX2 As Single, _
                                          ByRef fn_ConstAreaY2 As Single) As String
    ' The ByRef bounds are copied from the ConstArea of the service's response.
    Dim i_Resp As CountryByXYWS.ICountryByXYDetails = _WS.SinglePointDetails(_AuthToken(), fn_X, True, fn_Y, True)
    fn_ConstAreaX1 = i_Resp.ConstArea.X1
    fn_ConstAreaY1 = i_Resp.ConstArea.Y1
    fn_ConstAreaX2 = i_Resp.ConstArea.X2
    fn_ConstAreaY2 = i_Resp.ConstArea.Y2
    Return i_Resp.Country
  End Function

  Public Overrides Function CountryByXY(ByVal fo_Ps As System.Collections.Generic.IList(Of System.Drawing.PointF)) As System.Collections.Generic.IList(Of String)
    ' E.g. 1000 points go as chunks starting at 0, 400 and 800, the last holding 200 points; 400
    ' or fewer go in one request.
    If fo_Ps.Count > _MaxBatchSize Then
      Dim i_Return As New List(Of String)
      Dim i_Idx As Integer = 0
      Do While i_Idx < fo_Ps.Count
        For Each i_Code As String In _CountryByXY_internal(fo_Ps, i_Idx, Math.Min(_MaxBatchSize, fo_Ps.Count - i_Idx))
          i_Return.Add(i_Code)
        Next i_Code
        i_Idx += _MaxBatchSize
      Loop
      Return i_Return
    Else
      Return New List(Of String)(_CountryByXY_internal(fo_Ps, 0, fo_Ps.Count))
    End If
  End Function

  Private Shared Function _AuthToken() As String
    ' A fresh token is made for every request rather than kept between calls.
    Return CAuthToken.Vytvor(1, Date.Now.AddDays(1))
  End Function

  Private Function _CountryByXY_internal(ByVal fo_Ps As System.Collections.Generic.IList(Of System.Drawing.PointF), ByVal fn_FromIndex As Integer, ByVal fn_Count As Integer) As String()
    ' Copies the requested range into the service's own PointF type, which MultiPoint takes.
    Dim i_Points(0 To fn_Count - 1) As CountryByXYWS.PointF
    For l_I As Integer = 0 To fn_Count - 1
      Dim i_P As Drawing.PointF = fo_Ps(fn_FromIndex + l_I)
      Dim i_Pf As CountryByXYWS.PointF = New CountryByXYWS.PointF
      i_Pf.x = i_P.X
      i_Pf.y = i_P.Y
      i_Points(l_I) = i_Pf
    Next l_I
    Return _WS.MultiPoint(_AuthToken(), i_Points)
  End Function

End Class
