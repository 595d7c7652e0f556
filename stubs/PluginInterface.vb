' Stand-in for the host's library PluginInterface, which is not to be had: only what the plug-in uses.
Namespace PluginInterface

    ''' <summary>
    ''' One measured value of a sample: the feature's name and direction, its nominal, limits and
    ''' actual, the element's X/Y/Z nominals and the validation flags.
    ''' </summary>
    Public Class MEASTYPE
        Public MeasName As String
        Public MeasDir As String
        Public description As String
        Public nom As Double
        Public ldl As Double
        Public udl As Double
        Public actl As Double
        Public area As Double
        Public xnom As Double
        Public ynom As Double
        Public znom As Double
        Public veci As Double
        Public vecj As Double
        Public veck As Double
        Public valid_featmatch As Integer
        Public valid_proximity As Integer
        Public valid_InSpec As Integer
    End Class

End Namespace
