-- ERP database: the queue table SIST_API and the lot stock that Form1's SQL reads.
CREATE TABLE SIST_API (
    LONGINT_1 integer identity(1,1) primary key,
    CODE_s varchar(10) NULL,
    CORP_s varchar(20) NULL,
    GROUP_CATEGORY_s varchar(20) NULL,
    INTEGER_1 int NULL,
    INTEGER_6 int NULL,
    TEXTO1_10 varchar(50) NULL,
    TEXTO1_24 varchar(50) NULL,
    TEXTO2_x varchar(4000) NULL,
    TEXTO3_x varchar(4000) NULL,
    TEXTO5_x varchar(200) NOT NULL DEFAULT '',
    Resultado_Respuesta varchar(200) NULL,
    NumDoc_s varchar(50) NULL,
    IDConsulta_s varchar(50) NULL,
    Local_origen varchar(20) NULL,
    Local_destino varchar(20) NULL,
    ORIGIN varchar(20) NULL,
    Opcion_i int NOT NULL DEFAULT 0
);

CREATE TABLE INVT_Producto_Lotes (
    CORP varchar(20) NULL,
    ORIGIN varchar(20) NULL,
    LOTE_ID varchar(50) NULL,
    PRODUCT_ID_CORP varchar(80) NULL,
    WARE_CODE_CORP varchar(20) NULL,
    OH float NULL
);
