-- Schema of the laboratory's database (Psdb.mdb, an Access file read through Jet), kept here as plain
-- SQLite SQL for the OleDb stand-in in stubs/OleDb: every table and column that sqltxt.vb and
-- DB_Class.vb read or write. Dates are DATETIME (kept as 'yyyy-MM-dd HH:mm:ss'), flags BOOLEAN,
-- amounts DOUBLE. Create a database file with: sqlite3 Psdb.mdb < Psdb.sql
CREATE TABLE IF NOT EXISTS Numeradores (
    Periodo TEXT,
    Orden_a INTEGER,
    Orden_b INTEGER,
    Orden_c INTEGER
);

CREATE TABLE IF NOT EXISTS Clientes (
    Codigo TEXT,
    Nombre TEXT,
    Razon_Social TEXT,
    NIF TEXT,
    Direccion TEXT,
    Codigo_Postal TEXT,
    Poblacion TEXT,
    Provincia TEXT,
    Telefono TEXT,
    Movil TEXT,
    E_Mail TEXT,
    Transportista TEXT,
    Activo BOOLEAN DEFAULT 1,
    Colegiado TEXT,
    E_Mail_admin TEXT,
    E_Mail_doc TEXT,
    ExternalID TEXT,
    Cta_Contable TEXT,
    Cta_Contrapartida TEXT,
    Centro TEXT,
    Forma_Pago TEXT,
    Divisa TEXT,
    Impuesto INTEGER,
    IRPF DOUBLE,
    Serie TEXT,
    Tarifa TEXT,
    Descuento DOUBLE,
    Descuento_pp DOUBLE,
    Banco TEXT,
    Recargo BOOLEAN DEFAULT 0,
    Concepto TEXT,
    Bonificacion_1 DOUBLE,
    Condicion_1 DOUBLE,
    Tipo_Factura_A TEXT,
    Tipo_Factura_B TEXT,
    Tipo_Factura_C TEXT,
    Documento_P TEXT,
    Documento_A TEXT,
    Documento_F TEXT,
    Aviso BOOLEAN DEFAULT 0,
    Incorporar BOOLEAN DEFAULT 0,
    Texto_Aviso TEXT
);

CREATE TABLE IF NOT EXISTS Clientes_Direcciones (
    Id TEXT,
    Codigo TEXT,
    Nombre TEXT,
    Razon_Social TEXT,
    NIF TEXT,
    Direccion TEXT,
    Codigo_Postal TEXT,
    Poblacion TEXT,
    Provincia TEXT,
    Telefono TEXT,
    Movil TEXT,
    E_Mail TEXT,
    Transportista TEXT
);

CREATE TABLE IF NOT EXISTS Clientes_Colaboradores (
    Id INTEGER,
    Codigo TEXT,
    Nombre TEXT,
    NIF TEXT,
    Direccion TEXT,
    Codigo_Postal TEXT,
    Poblacion TEXT,
    Provincia TEXT,
    Telefono TEXT,
    Movil TEXT,
    E_Mail TEXT,
    Activo BOOLEAN DEFAULT 1,
    Colegiado TEXT
);

CREATE TABLE IF NOT EXISTS Transportistas (
    Codigo TEXT,
    Nombre TEXT,
    Razon_Social TEXT,
    NIF TEXT,
    Direccion TEXT,
    Codigo_Postal TEXT,
    Poblacion TEXT,
    Provincia TEXT,
    Telefono TEXT,
    Movil TEXT,
    E_Mail TEXT
);

CREATE TABLE IF NOT EXISTS Contactos (
    Codigo INTEGER,
    ExternalId TEXT,
    Nombre TEXT,
    Razon_Social TEXT,
    NIF TEXT,
    Direccion TEXT,
    Codigo_Postal TEXT,
    Poblacion TEXT,
    Provincia TEXT,
    Telefono TEXT,
    E_Mail TEXT
);

CREATE TABLE IF NOT EXISTS Albaranes (
    Numero INTEGER,
    Fecha DATETIME,
    Codigo TEXT,
    Razon_Social TEXT,
    Serie TEXT,
    Referencia TEXT,
    Descuento DOUBLE,
    Descuento_PP DOUBLE,
    Base DOUBLE DEFAULT 0,
    Gastos DOUBLE,
    Total DOUBLE,
    Doc_E INTEGER,
    Estado INTEGER
);

CREATE TABLE IF NOT EXISTS Albaranes_Lineas (
    ID INTEGER,
    Numero INTEGER,
    Codigo TEXT,
    Descripcion TEXT,
    Cantidad DOUBLE,
    Precio DOUBLE,
    DTO DOUBLE,
    IVA DOUBLE,
    Importe DOUBLE,
    Lote TEXT
);

CREATE TABLE IF NOT EXISTS Ordenes (
    Numero INTEGER,
    Orden INTEGER,
    Fecha DATETIME,
    Codigo TEXT,
    Razon_Social TEXT,
    Tarifa TEXT,
    Serie TEXT,
    Almacen TEXT,
    Referencia TEXT,
    Paciente TEXT,
    Transportista TEXT,
    Divisa TEXT,
    Valor_Divisa DOUBLE,
    Total_Divisa DOUBLE,
    Forma_Pago TEXT,
    Descuento DOUBLE,
    Descuento_PP DOUBLE,
    Base DOUBLE,
    Gastos DOUBLE,
    Impuesto INTEGER,
    Importe_Impuestos DOUBLE,
    Recargo DOUBLE,
    Importe_recargo DOUBLE,
    IRPF DOUBLE,
    Importe_IRPF DOUBLE,
    Total DOUBLE,
    Doc_E INTEGER,
    Doc_F INTEGER,
    CTA_Contable TEXT,
    CTA_Contrapartida TEXT,
    Concepto TEXT,
    Documento_P TEXT,
    Estado INTEGER,
    Facturado INTEGER,
    Numero_control INTEGER,
    Caja INTEGER,
    Fecha_Entrega DATETIME,
    Hora_Entrega DATETIME,
    Fecha_Cierre DATETIME,
    Cerrada TEXT,
    Incidencia TEXT,
    Repeticion BOOLEAN DEFAULT 0,
    Descripcion TEXT,
    Colaborador TEXT,
    Prescripcion TEXT,
    Tipo_Producto TEXT,
    Imagenes INTEGER,
    ExternalID TEXT,
    ExternalCom BOOLEAN DEFAULT 0,
    Centro TEXT
);

CREATE TABLE IF NOT EXISTS Ordenes_Productos (
    Numero INTEGER,
    Codigo TEXT,
    Descripcion TEXT,
    Cantidad DOUBLE
);

CREATE TABLE IF NOT EXISTS Ordenes_Cabecera (
    id INTEGER,
    Codigo TEXT,
    Numero INTEGER,
    Nombre TEXT,
    Razon_Social TEXT,
    NIF TEXT,
    Direccion TEXT,
    Codigo_Postal TEXT,
    Poblacion TEXT,
    Provincia TEXT,
    Telefono TEXT
);

CREATE TABLE IF NOT EXISTS Ordenes_Comentarios (
    Id INTEGER,
    Codigo INTEGER,
    Comentarios TEXT,
    Descripcion TEXT
);

CREATE TABLE IF NOT EXISTS Ordenes_Color (
    Id INTEGER,
    Codigo INTEGER,
    Guia TEXT,
    Color TEXT,
    I2 TEXT,
    D2 TEXT,
    C2 TEXT
);

CREATE TABLE IF NOT EXISTS Ordenes_Odontograma (
    Id INTEGER,
    Codigo INTEGER,
    Yeso_sup INTEGER, Yeso_Inf INTEGER, Silicona_Sup INTEGER, Silicona_Inf INTEGER,
    Alginato_Sup INTEGER, Alginato_Inf INTEGER, Ceras_Sup INTEGER, Ceras_Inf INTEGER,
    Cubetas_Sup INTEGER, Cubetas_Inf INTEGER, Otros TEXT, Articulador INTEGER,
    p11 BOOLEAN DEFAULT 0, p12 BOOLEAN DEFAULT 0, p13 BOOLEAN DEFAULT 0, p14 BOOLEAN DEFAULT 0,
    p15 BOOLEAN DEFAULT 0, p16 BOOLEAN DEFAULT 0, p17 BOOLEAN DEFAULT 0, p18 BOOLEAN DEFAULT 0,
    p21 BOOLEAN DEFAULT 0, p22 BOOLEAN DEFAULT 0, p23 BOOLEAN DEFAULT 0, p24 BOOLEAN DEFAULT 0,
    p25 BOOLEAN DEFAULT 0, p26 BOOLEAN DEFAULT 0, p27 BOOLEAN DEFAULT 0, p28 BOOLEAN DEFAULT 0,
    p31 BOOLEAN DEFAULT 0, p32 BOOLEAN DEFAULT 0, p33 BOOLEAN DEFAULT 0, p34 BOOLEAN DEFAULT 0,
    p35 BOOLEAN DEFAULT 0, p36 BOOLEAN DEFAULT 0, p37 BOOLEAN DEFAULT 0, p38 BOOLEAN DEFAULT 0,
    p41 BOOLEAN DEFAULT 0, p42 BOOLEAN DEFAULT 0, p43 BOOLEAN DEFAULT 0, p44 BOOLEAN DEFAULT 0,
    p45 BOOLEAN DEFAULT 0, p46 BOOLEAN DEFAULT 0, p47 BOOLEAN DEFAULT 0, p48 BOOLEAN DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Facturas (
    Numero DOUBLE,
    Fecha DATETIME,
    Facturado INTEGER,
    registrationCsv TEXT,
    invoiceId TEXT
);

CREATE TABLE IF NOT EXISTS Facturas_Verifactu (
    Codigo DOUBLE,
    Id_fiskaly TEXT,
    url TEXT,
    Qr BLOB,
    Texto_qr TEXT,
    Textoqr TEXT
);

CREATE TABLE IF NOT EXISTS Empresas (
    Codigo TEXT,
    Fecha_VF DATETIME
);
