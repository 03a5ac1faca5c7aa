''' <summary>
''' Who handles the insured risk, compared with the policy type (TiposPoliza): type 01, one company and
''' one insurer, is the plain individual policy; the policies above it have their building premiums
''' scaled by the policy's correction factors.
''' </summary>
Public Enum TipoAseguradoManejador As Integer
    Compania_Y_una_aseguradora = 1
End Enum
