''' <summary>
''' State shared by Display and its helpers: settings read from the .dat files beside the DLL
''' and the latest readings of the scale, its board and the scale hub.
''' </summary>
Public Module GlobalVariables
    Public adctype As Integer
    Public numbercycles As Integer
    Public minNumberOfCycles As Integer
    Public adc200Old As Integer
    Public display_state As Integer

    ' com.dat and the scale board read by MelreliaADC180
    Public porta_com As String
    Public peso_minimo As Double
    Public peso_serial As String = "0"
    Public can_register As Boolean
    Public weight_type As Integer
    Public last_get_peso As DateTime
    Public last_weight As Double

    Public display_serialport As ClientDisplay
    Public actual_prod_type As Integer

    ' Scale hub
    Public dllHubScale As Boolean
    Public lastReceived As String

    ' Lineo text-file integration
    Public txtintegration As Integer
    Public txtlastsend As String
    Public codigo_artigo As String
    Public interactions As Integer = 10
End Module
