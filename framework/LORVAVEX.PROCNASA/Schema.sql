-- Stand-in schema for LORVAVEX.PROCNASA: the users that CLS_USUARIO signs in (password database).
CREATE TABLE USUARIOS (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Login VARCHAR(50) NOT NULL,
    Password VARCHAR(100) NOT NULL,
    Nombre VARCHAR(100) NULL,
    Iniciales VARCHAR(10) NULL
);
INSERT INTO USUARIOS (Login, Password, Nombre, Iniciales) VALUES ('ADMIN', 'ADMIN', 'Administrador', 'ADM');
