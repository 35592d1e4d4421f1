-- WMS database: the tables and columns that Form1's SQL and the import API use.
CREATE TABLE Producto (
    IDProducto varchar(50) NOT NULL,
    IDCompania int NOT NULL,
    Nombre varchar(200) NULL,
    IDDivisionProducto int NULL,
    Nota1 varchar(100) NULL,
    Nota2 varchar(100) NULL,
    PRIMARY KEY (IDProducto, IDCompania)
);

CREATE TABLE Origen (
    IDOrigen varchar(50) NOT NULL PRIMARY KEY,
    Nota1 varchar(100) NULL
);

CREATE TABLE DocumentoIngreso (
    IDDocumentoIngreso varchar(50) NOT NULL,
    IDCompania int NOT NULL,
    IDBodega int NULL,
    IDTipoIngreso int NULL,
    IDOrigen varchar(50) NULL,
    Nota2 varchar(100) NULL,
    PRIMARY KEY (IDDocumentoIngreso, IDCompania)
);

CREATE TABLE DetalleIngreso (
    IDDocumentoIngreso varchar(50) NOT NULL,
    IDDetalleIngreso int NOT NULL,
    IDCompania int NOT NULL,
    IDBodega int NULL,
    IDProducto varchar(50) NULL,
    CantidadPedida float NULL,
    LoteFabricante varchar(50) NULL,
    PRIMARY KEY (IDDocumentoIngreso, IDDetalleIngreso, IDCompania)
);

CREATE TABLE DocumentoIngresoPedimento (
    IDDocumentoIngreso varchar(50) NOT NULL,
    Pedimento varchar(50) NULL,
    FechaPedimento datetime NULL
);

CREATE TABLE DocumentoSalida (
    IDDocumentoSalida varchar(50) NOT NULL,
    IDCompania int NOT NULL,
    IDBodega int NULL,
    IDTipoSalida int NULL,
    IDDestino varchar(50) NULL,
    Nota1 varchar(100) NULL,
    Nota2 varchar(100) NULL,
    Nota3 varchar(100) NULL,
    PRIMARY KEY (IDDocumentoSalida, IDCompania)
);

CREATE TABLE DetalleSalida (
    IDDocumentoSalida varchar(50) NOT NULL,
    IDDetalleSalida int NOT NULL,
    IDCompania int NOT NULL,
    IDBodega int NULL,
    IDProducto varchar(50) NULL,
    CantidadRequerida float NULL,
    CantidadSurtida float NULL,
    IDEmbarque varchar(50) NULL,
    Nota1 varchar(50) NULL,
    Nota2 varchar(50) NULL,
    DocumentoAlternativo varchar(50) NULL,
    PRIMARY KEY (IDDocumentoSalida, IDDetalleSalida, IDCompania)
);

CREATE TABLE HistRegistroSurtido (
    IDCompania int NOT NULL,
    IDEmbarque varchar(50) NULL,
    IDDocumentoSalida varchar(50) NULL,
    IDConjunto varchar(50) NULL,
    EtiquetaMaestra varchar(50) NULL,
    IDEstadoRegistroSurtido int NULL
);

CREATE TABLE MotivoAjuste (
    IDMotivoAjuste int NOT NULL PRIMARY KEY,
    Nombre varchar(100) NULL
);

CREATE TABLE DocumentoMovimientoInterno (
    IDDocumentoMovimientoInterno varchar(50) NOT NULL,
    IDCompania int NOT NULL,
    IDBodega int NOT NULL,
    IDMotivoAjuste int NULL
);

-- TransConjunto and HistTransConjunto keep the same columns in the same order (Form1 unions both).
CREATE TABLE TransConjunto (
    IDCompania int NOT NULL,
    IDBodega int NULL,
    IDConjunto varchar(50) NULL,
    ConjuntoOrigen varchar(50) NULL,
    IDTipoTransaccion int NOT NULL,
    IDProducto varchar(50) NULL,
    LoteProveedor varchar(50) NULL,
    Cantidad float NULL,
    IDEstadoCalidad varchar(10) NULL,
    IDDocumentoIngreso varchar(50) NULL,
    IDRecepcionTransporte varchar(50) NULL,
    IDDocumentoSalida varchar(50) NULL,
    IDDetalleSalida int NULL,
    IDDocumentoMovimientoInterno varchar(50) NULL,
    Observacion varchar(200) NULL,
    FechaHora datetime NULL,
    IDEstadoInterfaz int NULL
);

CREATE TABLE HistTransConjunto (
    IDCompania int NOT NULL,
    IDBodega int NULL,
    IDConjunto varchar(50) NULL,
    ConjuntoOrigen varchar(50) NULL,
    IDTipoTransaccion int NOT NULL,
    IDProducto varchar(50) NULL,
    LoteProveedor varchar(50) NULL,
    Cantidad float NULL,
    IDEstadoCalidad varchar(10) NULL,
    IDDocumentoIngreso varchar(50) NULL,
    IDRecepcionTransporte varchar(50) NULL,
    IDDocumentoSalida varchar(50) NULL,
    IDDetalleSalida int NULL,
    IDDocumentoMovimientoInterno varchar(50) NULL,
    Observacion varchar(200) NULL,
    FechaHora datetime NULL,
    IDEstadoInterfaz int NULL
);
