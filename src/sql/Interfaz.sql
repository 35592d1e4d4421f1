-- WMS interface database (setting dbInterfazName): the tables and columns that Form1's SQL uses.
CREATE TABLE DocumentoIngresoExportacion (
    IDCompania int NOT NULL,
    IDDocumentoIngreso varchar(50) NOT NULL,
    IDRecepcionTransporte varchar(50) NULL,
    IDTipoIngreso int NULL,
    DateTime datetime NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE DetalleIngresoExportacion (
    IDCompania int NOT NULL,
    IDDocumentoIngreso varchar(50) NOT NULL,
    IDRecepcionTransporte varchar(50) NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE DetalleRecepcionExportacion (
    IDCompania int NOT NULL,
    IDDocumentoIngreso varchar(50) NOT NULL,
    IDRecepcionTransporte varchar(50) NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE DocumentoSalidaExportacion (
    IDCompania int NOT NULL,
    IDDocumentoSalida varchar(50) NOT NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE DetalleSalidaExportacion (
    IDCompania int NOT NULL,
    IDDocumentoSalida varchar(50) NOT NULL,
    IDEmbarque varchar(50) NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE DetalleSurtidoExportacion (
    IDCompania int NOT NULL,
    IDDocumentoSalida varchar(50) NOT NULL,
    IDEmbarque varchar(50) NULL,
    DateTime datetime NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE ConsecutivoAjustesMBA (
    Folio int NOT NULL,
    IDDoctoMovtoInterno varchar(50) NULL,
    Fecha datetime NULL
);

CREATE TABLE InterfazMBA (
    Fecha datetime NULL,
    LONGINT_1 bigint NULL,
    Proceso varchar(50) NULL,
    IDDocumento varchar(50) NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE ConversionCalidadMBA (
    IDCompania int NOT NULL,
    IDBodega int NOT NULL,
    Empresa varchar(20) NOT NULL,
    IDEstadoCalidad varchar(10) NOT NULL,
    IDDivisionProducto int NULL,
    Sucursal varchar(20) NULL,
    Almacen varchar(20) NULL
);
