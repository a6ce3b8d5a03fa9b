' STAND-IN for CHK_NET, the licence updater that DORVOVIK starts when its licence is refused. The
' licence server cannot be reached from here, so it always refuses and exits.
Module CHK_NET
    Function Main() As Integer
        System.Console.WriteLine("CHK_NET: el servidor de licencias no esta disponible; la licencia no se renueva.")
        Return 1
    End Function
End Module
