''' <summary>
''' Converts integer dimensions to pixels: width and height multiply the dimension by a factor and
''' divide by VB (15000), while font sizes multiply by a factor and round. Each method takes its
''' factor from aCom.ConversorMedidasPlan2web when aCom is given, otherwise from WEB_W, WEB_H or
''' WEB_F. With no aCom, a width of 7500 gives 7500*1000/15000 = 500 px, and a font of 10 gives
''' 12.5, which Math.Round rounds to even, 12.
''' </summary>
Public Class ConvertDim
#Region "Comunes"
    '1 Inch = 15000Twips
    ''Llevamos una regla de 774 mm ideales
    Public Const VB As Integer = 15000 'centimos de pulgada decimales
     Public const WEB_W As Integer = 1000
     Public const WEB_H As Integer = 1000
     Public Const WEB_F As Decimal = 1.25D
#End Region


    '1 Inch = 15000Twips

    ''D=Dimensión
    Public Shared Function Ancho2Px(ByVal D As Integer, ByVal aCom As cComunArea) As Integer
        If aCom IsNot Nothing Then
            Return Convert.ToInt32((D * aCom.ConversorMedidasPlan2web.Opcion_Web_W) / VB)
        Else
            Return CInt(D * ConvertDim.WEB_W / ConvertDim.VB)
        End If
    End Function

    Public Shared Function Alto2Px(ByVal D As Integer, ByVal aCom As cComunArea) As Integer
        If aCom IsNot Nothing Then
            Return Convert.ToInt32((D * aCom.ConversorMedidasPlan2web.Opcion_Web_H) / VB)
        Else
            Return CInt(D * ConvertDim.WEB_H / ConvertDim.VB)
        End If
    End Function

    ''D=Dimension
    Public Shared Function Fuente2Px(ByVal D As Integer, ByVal aCom As cComunArea) As Integer
        If aCom IsNot Nothing Then
            Return Convert.ToInt32(Math.Round(D * aCom.ConversorMedidasPlan2web.Opcion_Web_F, 0))
        Else
            Return Convert.ToInt32(Math.Round(D * ConvertDim.WEB_F, 0))
        End If
    End Function


End Class
