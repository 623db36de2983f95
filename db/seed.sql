-- One user that can sign in, with the rows the code cannot make itself: the person, one area,
-- one post, one open contract (FBAJA 0) and the USUARIO row.
-- cLogin takes the DNI as a number (CInt), so the DNI 12345678Z is stored as 12345678 and signs
-- in as "12345678"; the full text 12345678Z is the alias. The password is stored as typed,
-- because cLogin compares it as it is: sign in with password "apunte".

-- Sign-in allowed (cComunArea.LeerOpciones refuses it when ENTRADA holds other than 1).
INSERT INTO opciones (clave, texto, valor) VALUES ('ENTRADA', 'Entrada a la aplicación permitida', '1');

INSERT INTO personal (dni, nombre, apellidos) VALUES (12345678, 'Ana', 'García Pérez');
INSERT INTO area (nombre) VALUES ('General');
INSERT INTO catalogpuesto (nombre) VALUES ('Técnico');

INSERT INTO contrato (dni, area, puesto, tarjeta, falta, fbaja)
SELECT 12345678, a.id, p.id, '0001', 20240101, 0
FROM area a, catalogpuesto p
WHERE a.nombre = 'General' AND p.nombre = 'Técnico';

INSERT INTO usuario (dni, alias, password,
                     accpersonal, edipersonal, acccliente, edicliente, accproyecto, ediproyecto,
                     accagenda, ediagenda, accrrhh, edirrhh,
                     habilitado, superusuario, idioma)
VALUES (12345678, '12345678Z', 'apunte',
        '1111111111', '1111111111', '1111111111', '1111111111', '1111111111', '1111111111',
        '1111111111', '1111111111', '1111111111', '1111111111',
        1, 0, 'es');
