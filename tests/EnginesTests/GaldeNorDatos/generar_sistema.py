#!/usr/bin/env python3
"""Writes the small data set that part 028 (SistemaR.exe) ships under 028_GaldeNor/System and the
scenario samples under 028_GaldeNor/Ejemplo, in the layouts that the program's readers expect
(claseLocaliza, modTopo, FnPoligonos, modTsunami, ModGranizo, modInundacion, modHuracan,
modComunes.ResultadosGeneralesExcel.vb and modComunes.CeldasExcelYFnPoligonos.vb). A made-up area
around Monterrey (state 19): three computation points, a few scenarios a hazard, enough for two
chunks (at least ten scenarios a chunk).

Run from the repository root:  python3 tests/EnginesTests/GaldeNorDatos/generar_sistema.py
"""
import os, sqlite3, struct, zipfile

RAIZ = os.path.join(os.path.dirname(os.path.abspath(__file__)), '..', '..', '..', '028_GaldeNor')
SISTEMA = os.path.join(RAIZ, 'System')
EJEMPLO = os.path.join(RAIZ, 'Ejemplo')

# Area of the sample: longitudes -100.5 .. -100.0, latitudes 25.5 .. 26.0.
X0, X1, Y0, Y1 = -100.5, -100.0, 25.5, 26.0
# Computation points (tsunami, surge) at the sample buildings.
PUNTOS = [(-100.31, 25.67), (-100.30, 25.68), (-100.20, 25.75)]


def ruta(*p):
    return os.path.join(SISTEMA, *p)


def cabeza(nx, ny, xlo, xhi, ylo, yhi, zlo, zhi):
    """56-byte grid header: 4 id bytes, Nx, Ny as Int16, Xlo Xhi Ylo Yhi Zlo Zhi as doubles."""
    return struct.pack('<4Bhh6d', 68, 83, 66, 66, nx, ny, xlo, xhi, ylo, yhi, zlo, zhi)


def malla(fmt, nx, ny, xlo, xhi, ylo, yhi, valor):
    """Header plus values row by row from ylo, x fastest; valor(ix, iy) gives each node."""
    vals = [valor(ix, iy) for iy in range(ny) for ix in range(nx)]
    return cabeza(nx, ny, xlo, xhi, ylo, yhi, min(vals), max(vals)) + struct.pack('<%d%s' % (len(vals), fmt), *vals)


def escribe(nombre, datos, modo='wb'):
    with open(ruta(nombre), modo) as f:
        f.write(datos)


def topografia():
    # MDT_Gral.dat / MDF_Gral.dat: count, "Xlo,Xhi,Nx", "Ylo,Yhi,Ny" of the general grid, file names.
    escribe('MDT_Gral.dat', '1\n-101,-100,1\n25,26,1\nMDT_1.grd\n', 'w')
    escribe('MDT_1.grd', malla('h', 11, 11, X0, X1, Y0, Y1, lambda ix, iy: 3 + 3 * ix))
    escribe('MDF_Gral.dat', '1\n-101,-100,1\n25,26,1\nMDF_1.grd\n', 'w')
    escribe('MDF_1.grd', malla('B', 11, 11, X0, X1, Y0, Y1, lambda ix, iy: 10))


def poligonos():
    # ERNM.mex: byte N (last slot), then per polygon NV, index, NV+1 X/Y pairs (pair 0 unused).
    caja = [(-101.0, 25.0), (-100.0, 25.0), (-100.0, 26.0), (-101.0, 26.0)]
    reg = []
    for _ in range(7):                      # slots 0..6: the country outline
        reg.append((caja, 19))
    for estado in range(1, 20):             # slots 7..25: states 1..19
        reg.append((caja if estado == 19 else [], estado))
    datos = struct.pack('<B', len(reg) - 1)
    for pts, ndx in reg:
        datos += struct.pack('<ii', len(pts), ndx) + struct.pack('<2f', 0, 0)
        for x, y in pts:
            datos += struct.pack('<2f', x, y)
    escribe('ERNM.mex', datos)
    # ERNPOLFR.GRN: count, then per polygon NX and NX X/Y pairs (roughness 4 inside, 3 outside).
    rugoso = [(-100.25, 25.70), (-100.15, 25.70), (-100.15, 25.80), (-100.25, 25.80)]
    escribe('ERNPOLFR.GRN', struct.pack('<ii', 1, len(rugoso)) + b''.join(struct.pack('<2f', *p) for p in rugoso))


def geo():
    """ERNLOC*.geo: per-state header (min CP, max CP, count, offset) then 66-byte records."""
    def registro(edo, mun, nombre, cpmin, cpmax, lon, lat, alt, fe, fr):
        return struct.pack('<hh40siifffBB', edo, mun, nombre.ljust(40).encode('ascii'), cpmin, cpmax, lon, lat, alt, fe, fr)

    def archivo(registros, estados=32):
        cab = [[0, 0, 0, 0] for _ in range(estados)]
        cuerpo = b''
        inicio = 16 * estados
        for edo, regs in registros.items():
            cab[edo - 1] = [min(r[3] for r in regs), max(r[4] for r in regs), len(regs), inicio + len(cuerpo)]
            for r in regs:
                cuerpo += registro(*r)
        return b''.join(struct.pack('<4i', *c) for c in cab) + cuerpo

    colonias = {19: [(19, 39, 'Monterrey Centro', 64000, 64999, -100.31, 25.67, 12.0, 10, 3),
                     (19, 19, 'San Pedro Garza Garcia', 66200, 66299, -100.40, 25.65, 20.0, 10, 3)]}
    municipios = {19: [(19, 39, 'Monterrey', 64000, 64999, -100.31, 25.67, 12.0, 10, 3),
                       (19, 46, 'San Nicolas de los Garza', 66400, 66499, -100.29, 25.74, 18.0, 10, 3)]}
    escribe('ERNLOCGRAL.geo', archivo(colonias))
    escribe('ERNLOCMUN.geo', archivo(municipios))
    escribe('ERNLOCDF.geo', archivo({}, 16))
    escribe('ERNLOCGRALPL.geo', archivo({}))
    escribe('ERNLOCMUNPL.geo', archivo({}))


def tsunami(nesc, frec, altura=0.2):
    """Counts, per scenario magnitude/frequency/epicentre, points, then one height block a scenario."""
    datos = struct.pack('<ii', nesc, len(PUNTOS))
    for k in range(1, nesc + 1):
        datos += struct.pack('<4f', 7.0 + 0.1 * k, frec(k), -100.6, 25.6)
    for p in PUNTOS:
        datos += struct.pack('<2f', *p)
    for k in range(1, nesc + 1):
        datos += struct.pack('<3f', altura * k, altura * k / 2, altura * k / 4)
    return datos


def granizo():
    # Header, source count, per source: name, "NodMic Alfa frec1 magmin magMax", NodMic "X Y" lines.
    fuentes = [('Fuente Monterrey Oeste', [(-100.40, 25.60), (-100.30, 25.60), (-100.30, 25.75), (-100.40, 25.75)]),
               ('Fuente Monterrey Este', [(-100.30, 25.60), (-100.15, 25.60), (-100.15, 25.80), (-100.30, 25.80)])]
    lineas = ['Catalogo de granizo (ejemplo)', str(len(fuentes))]
    for nombre, pts in fuentes:
        lineas.append(nombre)
        lineas.append('\t'.join(['4', '0.05', '5000', '5000', '30000']))
        lineas += ['%.2f\t%.2f' % p for p in pts]
    escribe('ERNGR1.nme', '\n'.join(lineas) + '\n', 'w')


def inundacion():
    n1, n2 = 12, 12
    nesc = n1 + n2
    escribe('ERNUSSOIL.GRN', malla('h', 3, 3, X0, X1, Y0, Y1, lambda ix, iy: 5))
    escribe('ERNESCU.GRN', malla('h', 3, 3, X0, X1, Y0, Y1, lambda ix, iy: 3))

    def catalogo(nombre, idx, cuenta, escenarios, malla_de):
        datos = struct.pack('<i', cuenta)
        lineas = []
        for k in escenarios:
            lineas.append('%d,%d' % (k, len(datos)))
            datos += malla_de(k)
        escribe(nombre, datos)
        escribe(idx, '\n'.join(lineas) + '\n', 'w')

    # Rain in thousandths of a metre over the whole area, basin depths in metres.
    lluvia = lambda k: malla('h', 3, 3, X0, X1, Y0, Y1, lambda ix, iy: 20 * k)
    catalogo('ESCPRECIP.BIN', 'fs3.idx', n1, range(1, n1 + 1), lluvia)
    catalogo('ERNNORT.BIN', 'fs4.idx', n2, range(n1 + 1, nesc + 1), lluvia)
    lejos = lambda k: malla('f', 2, 2, -99.0, -98.9, 24.0, 24.1, lambda ix, iy: 0.0)
    catalogo('ERNSABINAL.GRN', 'fs5.idx', nesc, range(1, nesc + 1), lejos)
    catalogo('ERNLAJAS.GRN', 'fs6.idx', nesc, range(1, nesc + 1), lejos)
    catalogo('ERNCATARINA.GRN', 'fs7.idx', nesc, range(1, nesc + 1),
             lambda k: malla('f', 2, 2, X0, -100.305, Y0, Y1, lambda ix, iy: 0.1 * k))
    catalogo('Hualahuises_Inunda.grn', 'fs8.idx', nesc, range(1, nesc + 1), lejos)
    catalogo('Cadereyta_Inunda.grn', 'fs9.idx', nesc, range(1, nesc + 1), lejos)


def viento(k):
    ev = malla('h', 3, 3, X0, X1, Y0, Y1, lambda ix, iy: 80 + 8 * k + 5 * ix)
    dv = malla('h', 3, 3, X0, X1, Y0, Y1, lambda ix, iy: 10 + k)
    return ev, dv


def huracan():
    nesc = 20
    # ERNMEV.CAF: counts, points, height blocks, then variance blocks; fsM.idx points at the heights.
    mev = struct.pack('<ii', nesc, len(PUNTOS)) + b''.join(struct.pack('<2f', *p) for p in PUNTOS)
    idx = []
    for k in range(1, nesc + 1):
        idx.append('%d,%d' % (k, len(mev)))
        mev += struct.pack('<3f', 0.15 * k, 0.1 * k, 0.0)
    for k in range(1, nesc + 1):
        mev += struct.pack('<3f', 0.04, 0.04, 0.0)
    escribe('ERNMEV.CAF', mev)
    escribe('fsM.idx', '\n'.join(idx) + '\n', 'w')
    # ERNVED.CAF: count, then per scenario the wind grid and its deviation grid; fsH.idx offsets.
    ved = struct.pack('<i', nesc)
    idx = []
    for k in range(1, nesc + 1):
        idx.append('%d,%d' % (k, len(ved)))
        ved += b''.join(viento(k))
    escribe('ERNVED.CAF', ved)
    escribe('fsH.idx', '\n'.join(idx) + '\n', 'w')


def plantilla_excel():
    """ERNCVASEG.xlsx: one sheet whose rows hold every cell that modComunes.CeldasExcelYFnPoligonos.vb fills."""
    celdas = {4: 'F', 6: 'F', 8: 'F', 12: 'D', 13: 'D', 56: 'C'}
    filas = {r: set(c) for r, c in celdas.items()}
    for r in range(22, 27):
        filas.setdefault(r, set()).update('DF')
    for r in range(31, 36):
        filas.setdefault(r, set()).update('DF')
    for r in range(40, 47):
        filas.setdefault(r, set()).update('CDEFG')
    for r in range(51, 56):
        filas.setdefault(r, set()).update('DF')
    textos = {(2, 'B'): 'RESULTADOS GENERALES', (22, 'B'): 'Valor asegurable', (23, 'B'): 'Prima pura anual',
              (40, 'B'): 'PML por periodo de retorno'}
    for (r, c) in textos:
        filas.setdefault(r, set()).add(c)
    compartidas = list(textos.values())
    xml_filas = []
    for r in sorted(filas):
        cs = []
        for c in sorted(filas[r]):
            if (r, c) in textos:
                cs.append('<c r="%s%d" t="s"><v>%d</v></c>' % (c, r, compartidas.index(textos[(r, c)])))
            else:
                cs.append('<c r="%s%d"/>' % (c, r))
        xml_filas.append('<row r="%d">%s</row>' % (r, ''.join(cs)))
    ns = 'http://schemas.openxmlformats.org/spreadsheetml/2006/main'
    rel = 'http://schemas.openxmlformats.org/officeDocument/2006/relationships'
    partes = {
        '[Content_Types].xml': '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<Types xmlns="http://schemas.openxmlformats.org/package/2006/content-types">'
        '<Default Extension="rels" ContentType="application/vnd.openxmlformats-package.relationships+xml"/>'
        '<Default Extension="xml" ContentType="application/xml"/>'
        '<Override PartName="/xl/workbook.xml" ContentType="application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml"/>'
        '<Override PartName="/xl/worksheets/sheet1.xml" ContentType="application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml"/>'
        '<Override PartName="/xl/sharedStrings.xml" ContentType="application/vnd.openxmlformats-officedocument.spreadsheetml.sharedStrings+xml"/>'
        '</Types>',
        '_rels/.rels': '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<Relationships xmlns="http://schemas.openxmlformats.org/package/2006/relationships">'
        '<Relationship Id="rId1" Type="%s/officeDocument" Target="xl/workbook.xml"/></Relationships>' % rel,
        'xl/workbook.xml': '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<workbook xmlns="%s" xmlns:r="%s"><sheets><sheet name="RESULTADOS GENERALES" sheetId="1" r:id="rId1"/></sheets>'
        '<calcPr calcId="0"/></workbook>' % (ns, rel),
        'xl/_rels/workbook.xml.rels': '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<Relationships xmlns="http://schemas.openxmlformats.org/package/2006/relationships">'
        '<Relationship Id="rId1" Type="%s/worksheet" Target="worksheets/sheet1.xml"/>'
        '<Relationship Id="rId2" Type="%s/sharedStrings" Target="sharedStrings.xml"/></Relationships>' % (rel, rel),
        'xl/worksheets/sheet1.xml': '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<worksheet xmlns="%s"><sheetData>%s</sheetData></worksheet>' % (ns, ''.join(xml_filas)),
        'xl/sharedStrings.xml': '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<sst xmlns="%s" count="%d" uniqueCount="%d">%s</sst>' % (ns, len(compartidas), len(compartidas),
                                                              ''.join('<si><t>%s</t></si>' % t for t in compartidas)),
    }
    with zipfile.ZipFile(ruta('ERNCVASEG.xlsx'), 'w', zipfile.ZIP_DEFLATED) as z:
        for nombre, texto in partes.items():
            z.writestr(zipfile.ZipInfo(nombre, (2024, 1, 1, 0, 0, 0)), texto)


def descripciones(peligro, nesc, nombre):
    """EscenarioTotal<k>.bin: one record a scenario as VB's FilePut writes the DescripcionEscenario
    structure (Byte, Int16, Int16-length string, Single, Double, Double)."""
    datos = b''
    for k in range(1, nesc + 1):
        texto = ('%s %d' % (nombre, k)).encode('ascii')
        datos += struct.pack('<Bhh', peligro, k, len(texto)) + texto + struct.pack('<fdd', float(k), -100.3, 25.7)
    escribe('EscenarioTotal%d.bin' % peligro, datos)


def escenarios_sueltos():
    """Single-scenario files for the esc job: .est (tsunami), .esi (flood), .esh (hurricane)."""
    with open(os.path.join(EJEMPLO, 'escenario.est'), 'wb') as f:
        f.write(tsunami(1, lambda k: 1.0, 2.0))
    with open(os.path.join(EJEMPLO, 'escenario.esi'), 'wb') as f:
        f.write(struct.pack('<i', 1) + malla('h', 3, 3, X0, X1, Y0, Y1, lambda ix, iy: 300))
    with open(os.path.join(EJEMPLO, 'escenario.esh'), 'wb') as f:
        ev, dv = viento(10)
        f.write(struct.pack('<ii', 1, len(PUNTOS)) + b''.join(struct.pack('<2f', *p) for p in PUNTOS)
                + struct.pack('<3f', 1.5, 1.0, 0.0) + struct.pack('<3f', 0.04, 0.04, 0.0) + ev + dv)


# ---------------------------------------------------------------- portfolios
RRC1 = [("NUM_POLIZA", "String"), ("NUM_REGISTRO", "Int32"), ("FECHA_INICIO", "DateTime"), ("FECHA_FIN", "DateTime"),
        ("INM_VALOR_ASEGURABLE", "Double"), ("CONT_VALOR_ASEGURABLE", "Double"), ("CONSEC_VALOR_ASEGURABLE", "Double"),
        ("CONVENIO_VALOR_ASEGURABLE", "Double"), ("PORCENTAJE_RETENCION", "Double"), ("TIPO_PRIMER_RIESGO", "Int32"),
        ("MONTO_PRIMER_RIESGO", "Double"), ("CONSEC_LIMITE_MAXIMO", "Double"), ("CONSEC_PERIODO_COBERTURA", "Int32"),
        ("CONVENIO_LIMITE_MAXIMO", "Double"), ("INM_DEDUCIBLE", "Double"), ("CONT_DEDUCIBLE", "Double"),
        ("CONSEC_DEDUCIBLE", "Double"), ("CONVENIO_DEDUCIBLE", "Double"), ("INM_COASEGURO", "Double"),
        ("CONT_COASEGURO", "Double"), ("CONSEC_COASEGURO", "Double"), ("CONVENIO_COASEGURO", "Double"),
        ("CLAVE_ESTADO", "Int32"), ("CODIGO_POSTAL", "String"), ("LONGITUD", "Double"), ("LATITUD", "Double"),
        ("PRIMERA_LINEA_MAR", "Int32"), ("PRIMERA_LINEA_LAGO", "Int32"), ("SOBREELEVACION_DESPLANTE", "Int32"),
        ("RUGOSIDAD", "Int32"), ("USO_INMUEBLE", "Int32"), ("NUM_PISOS", "Int32"), ("PISO", "Int32"),
        ("TIPO_CUBIERTA", "Int32"), ("FORMA_CUBIERTA", "Int32"), ("IRRE_PLANTA", "Int32"), ("OBJETOS_CERCA", "Int32"),
        ("AZOTEA", "Int32"), ("TAMAÑO_CRISTAL", "Int32"), ("TIPO_VENTANAS", "Int32"), ("TIPO_DOMOS", "Int32"),
        ("SOPORTE_VENTANA", "Int32"), ("PORCENTAJE_CRISTAL_FACHADAS", "Int32"), ("PORCENTAJE_DOMOS", "Int32"),
        ("OTROS_FACHADA", "Int32"), ("MUROS_CONTENCION", "Int32")]
DATOS_GENERALES = [("NumeroPoliza", "String"), ("TipoPoliza", "Int32"), ("FechaInicio", "DateTime"), ("FechaFin", "DateTime")]
CAPAS = [("NumeroPoliza", "String"), ("NumeroCapa", "String"), ("Retencion", "Double"), ("LimiteMaximo", "Double"),
         ("Coaseguro", "Double")]


def ubicacion(pol, reg, x, y, cp, edo, plm, uso, pisos=2, ini='2024-01-01T00:00:00', fin='2025-01-01T00:00:00', rug=None):
    """One RRC1 row: building, contents and consequential values with 2% deductibles."""
    fila = [pol, reg, ini, fin, 1000000.0, 500000.0, 200000.0, 0.0, 100.0, 0, None, None, None, None,
            2.0, 2.0, 2.0, 0.0, 0.0, 0.0, 0.0, 0.0, edo, cp, x, y, plm, 2, 0, rug, uso, pisos, 1,
            1, 1, 1, 2, 2, 1, 1, 1, 1, 1, 1, 1, 1]
    assert len(fila) == len(RRC1)
    return fila


# Individual policy POL-001: three located buildings, one located by postal code only (with a state
# that differs from the one the code belongs to: a warning) and one with an unknown use (an error).
INDIVIDUAL = [ubicacion('POL-001', 1, -100.31, 25.67, '64000', 19, 1, 1),
              ubicacion('POL-001', 2, -100.30, 25.68, '64010', 19, 2, 16, pisos=1),
              ubicacion('POL-001', 3, -100.20, 25.75, '66400', 19, 2, 3),
              ubicacion('POL-001', 4, None, None, '64020', 18, 2, 1),
              ubicacion('POL-001', 5, -100.29, 25.70, '64030', 19, 2, 99)]
# Collective policies (type 1, two layers each): POL-C01 over three buildings, POL-C02 over two
# buildings worth ten times as much. Layers are listed highest first: the loaders sort them.
COLECTIVA_DG = [('POL-C01', 1, '2024-01-01T00:00:00', '2025-01-01T00:00:00'),
                ('POL-C02', 1, '2024-01-01T00:00:00', '2025-01-01T00:00:00')]
COLECTIVA_CAPAS = [('POL-C01', 'Capa 2', 50.0, 3000000.0, None), ('POL-C01', 'Capa 1', 100.0, 1000000.0, None),
                   ('POL-C02', 'Capa 2', 50.0, 30000000.0, None), ('POL-C02', 'Capa 1', 100.0, 10000000.0, None)]


def colectiva(fila):
    fila = list(fila)
    for nombre in ('FECHA_INICIO', 'FECHA_FIN', 'PORCENTAJE_RETENCION', 'TIPO_PRIMER_RIESGO', 'MONTO_PRIMER_RIESGO',
                   'CONSEC_LIMITE_MAXIMO', 'CONSEC_PERIODO_COBERTURA', 'CONVENIO_LIMITE_MAXIMO'):
        fila[[c for c, _ in RRC1].index(nombre)] = None
    return fila


COLECTIVA = [colectiva(ubicacion('POL-C01', k, x, y, cp, 19, plm, uso)) for k, (x, y, cp, plm, uso) in
             enumerate([(-100.31, 25.67, '64000', 1, 1), (-100.30, 25.68, '64010', 2, 16), (-100.20, 25.75, '66400', 2, 3)], 1)]
for k, (x, y) in enumerate([(-100.31, 25.67), (-100.30, 25.68)], 1):
    fila = colectiva(ubicacion('POL-C02', k, x, y, '64000', 19, 2, 1))
    fila[4:7] = [10000000.0, 5000000.0, 2000000.0]
    COLECTIVA.append(fila)

XSD_TIPO = {'String': 'xs:string', 'Int32': 'xs:int', 'DateTime': 'xs:dateTime', 'Double': 'xs:double'}
SQL_TIPO = {'String': 'VARCHAR(50)', 'Int32': 'INTEGER', 'DateTime': 'DATETIME', 'Double': 'DOUBLE'}


def esquema():
    def tabla(nombre, cols):
        return ('        <xs:element name="%s">\n          <xs:complexType>\n            <xs:sequence>\n' % nombre +
                ''.join('              <xs:element name="%s" type="%s" minOccurs="0" />\n' % (c, XSD_TIPO[t]) for c, t in cols) +
                '            </xs:sequence>\n          </xs:complexType>\n        </xs:element>\n')
    texto = ('<?xml version="1.0" encoding="utf-8"?>\n'
             '<xs:schema id="Cartera" xmlns="" xmlns:xs="http://www.w3.org/2001/XMLSchema" '
             'xmlns:msdata="urn:schemas-microsoft-com:xml-msdata">\n'
             '  <xs:element name="Cartera" msdata:IsDataSet="true">\n    <xs:complexType>\n'
             '      <xs:choice minOccurs="0" maxOccurs="unbounded">\n' +
             tabla('RRC1', RRC1) + tabla('TB_DatosGeneralesCartera', DATOS_GENERALES) + tabla('TB_Capas', CAPAS) +
             '      </xs:choice>\n    </xs:complexType>\n  </xs:element>\n</xs:schema>\n')
    with open(ruta('Schema.xsd'), 'w', encoding='utf-8') as f:
        f.write(texto)


def cartera_xml(nombre, tablas):
    def valor(v, t):
        if t == 'Double':
            return repr(float(v))
        return str(v)
    lineas = ['<?xml version="1.0" encoding="utf-8"?>', '<Cartera>']
    for tabla, cols, filas in tablas:
        for fila in filas:
            lineas.append('  <%s>' % tabla)
            lineas += ['    <%s>%s</%s>' % (c, valor(v, t), c) for (c, t), v in zip(cols, fila) if v is not None]
            lineas.append('  </%s>' % tabla)
    lineas.append('</Cartera>')
    with open(os.path.join(EJEMPLO, nombre), 'w', encoding='utf-8') as f:
        f.write('\n'.join(lineas) + '\n')


def cartera_sqlite(nombre, tablas):
    archivo = os.path.join(EJEMPLO, nombre)
    if os.path.exists(archivo):
        os.remove(archivo)
    con = sqlite3.connect(archivo)
    for tabla, cols, filas in tablas:
        # SQLite column names carry no Ñ: the loaders rename TAMANO_CRISTAL.
        nombres = [c.replace('Ñ', 'N') for c, _ in cols]
        con.execute('CREATE TABLE %s (%s)' % (tabla, ', '.join('%s %s' % (n, SQL_TIPO[t]) for n, (_, t) in zip(nombres, cols))))
        # The SQLite loaders read a missing policy date as empty text.
        fechas = [i for i, (c, _) in enumerate(cols) if c in ('FECHA_INICIO', 'FECHA_FIN')]
        filas = [['' if i in fechas and v is None else v for i, v in enumerate(f)] for f in filas]
        con.executemany('INSERT INTO %s VALUES (%s)' % (tabla, ','.join('?' * len(cols))), filas)
    con.commit()
    con.close()


def cartera_oed():
    """OED account (one account, two layers listed highest first: a collective policy) and location files."""
    cuenta = ['PortNumber,AccNumber,AccCurrency,PolNumber,PolPerilsCovered,PolInceptionDate,PolExpiryDate,LayerNumber,LayerParticipation,LayerLimit,LayerAttachment',
              '1,POL-O01,MXN,POL-O01,WW1,2024-01-01,2025-01-01,2,0.5,1500000,1000000',
              '1,POL-O01,MXN,POL-O01,WW1,2024-01-01,2025-01-01,1,0.5,1000000,100000']
    cols = ['PortNumber', 'AccNumber', 'LocNumber', 'CountryCode', 'LocCurrency', 'LocPeril', 'LocPerilsCovered',
            'PostalCode', 'Latitude', 'Longitude', 'OccupancyCode', 'NumberOfStoreys', 'BuildingTIV', 'ContentsTIV', 'BITIV',
            'LocDed1Building', 'LocDed3Contents', 'LocDed4BI', 'FlexiLocBeachFront', 'FlexiLocSuperelevation_Desplant',
            'FlexiLocStory', 'FlexiLocRoofCoverType', 'FlexiLocRoofCoverGeometry', 'FlexiLocIrregularitiesInPlant',
            'FlexiLocNearbyObjects', 'FlexiLocRooftop', 'FlexiLocGlassSize', 'FlexiLocWindowsType', 'FlexiLocDomesType',
            'FlexiLocWindowsSupport', 'FlexiLocGlassPercentage', 'FlexiLocDomesPercentage', 'FlexiLocFacade',
            'FlexiLocRetainingWalls', 'LocDedType1Building', 'LocDedType2Other', 'LocDedType3Contents', 'LocDedType4BI',
            'LocDedType5PD', 'LocDedType6All', 'LocLimit5PD', 'LocLimit6All', 'LocLimitType1Building', 'LocLimitType2Other',
            'LocLimitType3Contents', 'LocLimitType4BI', 'LocLimitType5PD', 'LocLimitType6All']
    filas = [['1', 'POL-O01', '1', 'MX', 'MXN', 'WW1', 'WW1', '64000', '25.67', '-100.31', '1050', '2', '1000000', '500000',
              '200000', '0.02', '0.02', '0.02', '1', '0', '1', '1', '1', '1', '2', '2', '1', '1', '1', '1', '1', '1', '1', '1'] + [''] * 14,
             ['1', 'POL-O01', '2', 'MX', 'MXN', 'WW1', 'WW1', '64010', '25.68', '-100.30', '1250', '1', '1000000', '500000',
              '200000', '0.02', '0.02', '0.02', '0', '0', '1', '1', '1', '1', '2', '2', '1', '1', '1', '1', '1', '1', '1', '1'] + [''] * 14]
    with open(os.path.join(EJEMPLO, 'cuenta_oed.csv'), 'w', encoding='utf-8') as f:
        f.write('\n'.join(cuenta) + '\n')
    with open(os.path.join(EJEMPLO, 'ubicaciones_oed.csv'), 'w', encoding='utf-8') as f:
        f.write('\n'.join(','.join(c) for c in [cols] + filas) + '\n')


def proyecto():
    """ProyectoRH_Mex.sys: the empty project (.resrh) that LS fills through CProyecto, in the OleDb
    stand-in's format (a SQLite database), with the tables and columns CProyecto and part 008 use."""
    archivo = ruta('ProyectoRH_Mex.sys')
    if os.path.exists(archivo):
        os.remove(archivo)
    con = sqlite3.connect(archivo)
    errores = ('NumeroPoliza TEXT, NumeroRegistro TEXT, NombreTabla TEXT, DescripcionError TEXT, TipoError TEXT, '
               'ClaveError TEXT, NumRegEliminado TEXT')
    tablas = {
        'TBPerdidaPeligro': 'NumId INTEGER, PPAnualRet DOUBLE, PPAnualTot DOUBLE, PPDevengadaRet DOUBLE, PPDevengadaTot DOUBLE, '
                            'PPNodevengadaRet DOUBLE, PPNodevengadaTot DOUBLE, NESC INTEGER, NumEsceRetenido INTEGER, '
                            'NumEsceTotal INTEGER, NumFrec INTEGER',
        'TB_ArchEsceRetTotalFrec': 'Id INTEGER, EsceRetenido BLOB, EsceTotal BLOB, Frec BLOB',
        'TBErrores': errores, 'TBErrores_Ing': errores, 'TBAdvertencias': errores, 'TBAdvertencias_Ing': errores,
        'TBArchSqm': 'ERNFTSE BLOB',
        'TBDatosGenerales': 'RutaCarteraIndep TEXT, RutaCarteraIndep2 TEXT, RutaCarteraColect TEXT, RutaCarteraColect2 TEXT, '
                            'FechaCorte TEXT, TipoEval TEXT',
        'TBEvalEscenarios': 'Peligro TEXT, Escenario TEXT, Total DOUBLE, Retenida DOUBLE',
        'TBPMLOrigen': 'Retenida DOUBLE, Total DOUBLE',
        'TBTR': 'Tr DOUBLE',
        'TBBanderaPeligros': 'BanPel BOOLEAN',
        'TBDatosAdicionales': 'Val_Aseg_Total DOUBLE, Val_Indem_Ret DOUBLE, Indem_Ret_PC DOUBLE',
        'TBArregloRetencionLimites': 'Retencion DOUBLE, Limites DOUBLE',
    }
    for tabla, columnas in tablas.items():
        clave = '' if tabla in ('TBPerdidaPeligro', 'TB_ArchEsceRetTotalFrec') else 'IdReg INTEGER PRIMARY KEY AUTOINCREMENT, '
        con.execute('CREATE TABLE %s (%s%s)' % (tabla, clave, columnas))
    con.commit()
    con.close()


def ocupaciones():
    # OEDOcc.csv: column 0 the OED occupancy code, column 2 the program's USO_INMUEBLE.
    filas = [('1000', 'Unknown', '1'), ('1050', 'Residential', '1'), ('1051', 'Single family dwelling', '1'),
             ('1052', 'Multi-family dwelling', '2'), ('1100', 'Commercial', '3'), ('1150', 'Hotels', '5'),
             ('1250', 'Industrial', '16'), ('1300', 'Warehouses', '17')]
    with open(ruta('OEDOcc.csv'), 'w', encoding='utf-8') as f:
        f.write('OEDCode,Description,USO_INMUEBLE\n' + ''.join('%s,%s,%s\n' % r for r in filas))


if __name__ == '__main__':
    os.makedirs(SISTEMA, exist_ok=True)
    os.makedirs(EJEMPLO, exist_ok=True)
    topografia()
    poligonos()
    geo()
    escribe('WELTEZO-TS.bin', tsunami(20, lambda k: 0.02 / k))
    granizo()
    inundacion()
    huracan()
    plantilla_excel()
    for peligro, nesc, nombre in ((3, 20, 'Tsunami'), (4, 24, 'Granizo'), (5, 24, 'Lluvia'), (6, 20, 'Huracan')):
        descripciones(peligro, nesc, nombre)
    escenarios_sueltos()
    esquema()
    ocupaciones()
    individual = [('RRC1', RRC1, INDIVIDUAL)]
    coleccion = [('TB_DatosGeneralesCartera', DATOS_GENERALES, COLECTIVA_DG), ('TB_Capas', CAPAS, COLECTIVA_CAPAS),
                 ('RRC1', RRC1, COLECTIVA)]
    cartera_xml('cartera.xml', [('RRC1', RRC1, INDIVIDUAL[:4])])
    cartera_sqlite('cartera.sqlite', individual)
    cartera_sqlite('cartera.accdb', individual)
    proyecto()
    cartera_sqlite('cartera_colectiva.sqlite', coleccion)
    cartera_oed()
