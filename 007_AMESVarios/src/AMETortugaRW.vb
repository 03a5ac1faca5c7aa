' Holds an AME's header values and per-scenario grid file list in a form XmlSerializer can read
' and write, with the public fields as the XML elements. The second constructor fills it from an
' AMETortuga, ExportToXml writes it to disk, and ImportFromXml reads a file back into a new
' instance. Scenario ids and intensity and moment indices are 1-based, while the arrays are
' 0-based.
Imports WELTEZO.MetadatosCAPRA
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' This class is not meant to be used directly by users.
''' It is used by AMETortuga class to read/write the .AME file 
''' in XML format.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),
 System.SerializableAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)>
Public Class AMETortugaRW
    Public HazardType As Integer

    Public NumIntensities As Integer

    Public NumMoments As Integer

    Public NumScenarios As Integer = 0

    Public RandomType As Integer

    Public VariableType As Integer

    Public METADATOS As New MetaDatosCAPRA

    <System.Xml.Serialization.XmlArrayItemAttribute("ESCENARIO", IsNullable:=False)>
    Public ESCENARIOS() As EscenarioTortuga

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to build instances during
    ''' deserialization.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' When absolutePath is False, only bare file names are stored, which WriteInNewDirectory uses
    ''' after copying the grids beside the new AME file. AMETortuga.OpenRead then resolves names
    ''' that are not rooted against that file's folder.
    ''' </summary>
    Public Sub New(ByVal T As AMETortuga, ByVal absolutePath As Boolean)
        NumIntensities = T.NumIntensities
        NumMoments = T.NumMoments
        NumScenarios = T.NumScenarios
        HazardType = CType(T.HazardType, Integer)
        METADATOS = New MetaDatosCAPRA
        METADATOS = T.Metadata
        RandomType = CType(T.RandomVariableType, Integer)

        ' If NumScenarios is 0, the upper bound is -1 and ESCENARIOS becomes an empty array.
        ReDim ESCENARIOS(NumScenarios - 1)

        For i = 1 To NumScenarios
            ESCENARIOS(i - 1) = New EscenarioTortuga
            ESCENARIOS(i - 1).Frequency = T.Frequency(i)
            ESCENARIOS(i - 1).Name = T.ScenarioName(i)
            ESCENARIOS(i - 1).id = i
            ReDim ESCENARIOS(i - 1).Malla(NumIntensities * NumMoments)
            ' Contador fills Malla intensity by intensity. With 3 moments, intensity 2 and moment
            ' 1 goes to index 3.
            Dim Contador As Integer = 0
            For ni = 1 To NumIntensities
                For nm = 1 To NumMoments
                    ESCENARIOS(i - 1).Malla(Contador) = New Malla
                    If absolutePath Then
                        ESCENARIOS(i - 1).Malla(Contador).fileName = T.GridFileName(i, ni, nm)
                    Else
                        ESCENARIOS(i - 1).Malla(Contador).fileName = Path.GetFileName(T.GridFileName(i, ni, nm))
                    End If
                    ESCENARIOS(i - 1).Malla(Contador).IDIntensidad = ni
                    ESCENARIOS(i - 1).Malla(Contador).IDMomento = nm
                    Contador += 1
                Next
            Next
        Next
    End Sub

    Public Shared Function ImportFromXml(ByVal fileName As String) As AMETortugaRW

        ' Using closes the reader even if Deserialize throws.
        Using SR As StreamReader = New StreamReader(fileName)
            Dim xs As XmlSerializer = New XmlSerializer(GetType(AMETortugaRW))
            Dim t = CType(xs.Deserialize(SR), AMETortugaRW)

            Return t
        End Using
    End Function

    Public Sub ExportToXml(ByVal fileName As String)
        Dim xs As XmlSerializer = New XmlSerializer(GetType(AMETortugaRW))
        Dim listWriter As System.IO.StreamWriter
        ' StreamWriter overwrites any existing file at fileName.
        listWriter = New StreamWriter(fileName)
        xs.Serialize(listWriter, CObj(Me))
        listWriter.Close()
    End Sub


End Class
