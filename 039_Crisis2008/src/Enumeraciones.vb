Namespace Enumeraciones

    <CLSCompliant(True)> Public Module Enumeraciones

        ''' <summary>
        ''' Distance from a hypocentre to a site that an attenuation model is written for. Where two
        ''' names stand for one distance, they carry the same value.
        ''' </summary>
        Public Enum TipoDistancia
            Epicentral = 0
            Hypocentral = 1
            Joyner_Boore = 2
            Rrup = 3
            HipocentralFallas = 4
            Logartmica = 5
            Repi = Epicentral
            Rhypo = Hypocentral
            Jb = Joyner_Boore
        End Enum

    End Module

End Namespace
