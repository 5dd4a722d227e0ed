-- Sample data for the README's start command (not shipped to users): one company, one user, and the
-- e-invoicing service URLs pointing at the stand-in that start.sh starts on this machine.
INSERT INTO EMPRESA (CODEMPRESA, NOMCONTRIBUYENTE, RUCCONTRIBUYENTE) VALUES (1, 'EMPRESA DEMO S.A.', '80000001-3')
INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, PASSUSUARIO, USUGRA, CODEMPRESA) VALUES (1, 'ADMIN', '1234', 'ADMIN', 1)
INSERT INTO VENTASCONFIG (CODCONFIG, CODEMPRESA, FAC_URL, FAC_URL3) VALUES (1, 1, 'http://127.0.0.1:18080/ws/', 'http://127.0.0.1:18080/ws/')
