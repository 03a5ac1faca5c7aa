''' <summary> Indica los tipos de limite combinado </summary>
<CLSCompliant(True)>
Public Enum TiposLimiteCombinado
    ''' <summary>Todos los rubros</summary>
    ValoresTotales = 0
    ''' <summary>Cada rubro independiente</summary>
    LimitesIndependientes = 1
    ''' <summary>Edificio y Contenido</summary>
    EdifCont = 12
    ''' <summary>Edificio, Contenido y Consecuencial</summary>
    EdifContConsec = 123
    ''' <summary>Edificio y Consecuencial</summary>
    EdifConsec = 13
    ''' <summary>Edificio y Convenio</summary>
    EdifConvenio = 14
    ''' <summary>Edificio, Contenido y Convenio</summary>
    EdifContConvenio = 124
    ''' <summary>Contenido y Consecuencial</summary>
    ContConsec = 23
    ''' <summary>Contenido y Convenio</summary>
    ContConv = 24
    ''' <summary>Contenido, Consecuencial y Convenio</summary>
    ContConsecConvenio = 234
    ''' <summary>Consecuencial y Convenio</summary>
    ConsecConv = 34

End Enum

''' <summary>
''' Values rise from 1 to 4 as properties in a policy become more grouped, so Independientes is the
''' least grouped form and Cumulos the most. No member has the value 0, so an unassigned variable of
''' this type holds 0 and matches no named form. Any check for a valid value must reject it.
''' </summary>
<CLSCompliant(True)>
Public Enum TiposPoliza
    ''' <summary>
    ''' La independencia es todos contra todos, donde cada obra(Local/edificio/domicilio/conjunto/estructura/elemento) por separado posee una prima para cada SA(Rubro/Material),
    ''' Si el cliente contrata dos obras, en una de ellas pudiera asegurar solo el edificio, mientras que en la otra podria asegurar edificio, computadoras e insumos(invntario)
    ''' Comunmente en varias aseguradoras en la misma poliza o internamente un mismo obra suele contratar un solo VL o Rubro a la misma vez
    ''' por ejemplo : "Domicilio"
    ''' Es la forma mas basica de toda poliza
    ''' </summary>
    Independientes = 1
    ''' <summary>
    ''' Semiagrupadas, dos o mas obras en la misma poliza pero asegurandose conjuntamente un mismo VL o SA,
    ''' por ejemplo : todos los edificios de la poliza tienen que ser asegurados.
    ''' </summary>
    SemiAgrupadas = 2
    ''' <summary>
    ''' Todas las obras estan agrupadas por un mismo VL
    ''' por ejemplo : "Alcance"
    ''' </summary>
    Agrupadas = 3
    ''' <summary>
    ''' Los limites combinados, solo si se otorga es perteneciente a la forma mas agrupada
    ''' por ejemplo : "Cumulos"
    ''' </summary>
    Cumulos = 4
    ''' <summary>Nombres con que las otras partes llaman a las formas de arriba.</summary>
    Independiente = Independientes
    Individual = Independientes
    Flotante = Independientes
    CapasConSuma = Independientes
    CFacultativoTipoReaseguroFacultativoProporcional = Independientes
    SemiAgrupada = SemiAgrupadas
    SemiGlobal = SemiAgrupadas
    Excedentes = SemiAgrupadas
    PrimerRiesgo = SemiAgrupadas
    CapasSinSuma = SemiAgrupadas
    Colectiva = SemiAgrupadas
    CARMixto = SemiAgrupadas
    ExcesosSublimitesDeclaradosLmtGlobal = SemiAgrupadas
    Agrupada = Agrupadas
    Agrupables = Agrupadas
    Exceso = Agrupadas
    ConBeneficio = Agrupadas
    ColectivaOAgrup = Agrupadas
    Cumulo = Agrupadas
    ExdeslindeLmtGlobalRetDedCasa = Agrupadas
    ''' <summary>Formas que ninguna carga asigna; solo se comparan.</summary>
    R_CartaAvio = 5
    Riesgo_No_Valuable = 6
End Enum

''' <summary>Detalla los diferentes tipos de rubros(Material). Edificio, Contenido y Consecuencial son rubros
''' Humana es para lo relacionado a la parte AT(Accientes personales)
''' Combinado para los limites combinados
''' </summary>
<CLSCompliant(True)>
Public Enum TiposRubro
    ''' <summary>Tipo de rubro. Material.</summary>
    Edificio = 1
    ''' <summary>Tipo de rubro. Material.</summary>
    Contenidos = 2
    ''' <summary>Tipo de rubro. Material.</summary>
    Consecuencial = 3
    ''' <summary>Tipo de rubro. Material.</summary>
    Convenio = 4
    ''' <summary>Tipo de rubro. Accidentes personales.</summary>
    Humana = 5
    ''' <summary>Tipo de rubro. Limites combinados.</summary>
    Combinado = 6
    ''' <summary>Nombres con que las otras partes llaman a los rubros de arriba.</summary>
    EdificioColapso = Edificio
    Contenido = Contenidos
    ConsecuenciasGenerales = Consecuencial
    ConvenioMultiplesUbicaciones = Convenio
    Ocupantes = Humana
    ServiciosHumanos = Humana
    CampoVacio = Combinado
End Enum

''' <summary>
''' No member has the value 0, so an unassigned variable of this type holds 0 and names no payer.
''' Code that reads it must treat 0 as unset rather than as one of the three payers.
''' </summary>
<CLSCompliant(True)>
Public Enum QuienPaga
    ''' <summary>Pago por parte del cliente. </summary>
    Cliente = 1
    ''' <summary>Pago por parte de la aseguradora. </summary>
    Asegurador = 2

    ''' <summary>Si la prima la paga el RE debe rebajarse del neto que la aseguradora recibe</summary>
    ReAsegurador = 3
    ''' <summary>Nombres con que las otras partes llaman al asegurador.</summary>
    Aseguradora = Asegurador
    CIA = Asegurador
    Cedente = Asegurador
    Social = Asegurador
End Enum
