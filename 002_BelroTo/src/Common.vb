''' <summary>
''' Module fields are shared across the process. Changing one affects every later request.
''' </summary>
Public Module Common
    Public intReqContinueTimeout As Integer = 350
    Public intReqTimeout As Integer = 300000
    Public intReqReadWriteTimeout As Integer = 100000

    Public In_Debug As Boolean = False 'True para entrar a debug y no mandar actualizacion a la nube
End Module
