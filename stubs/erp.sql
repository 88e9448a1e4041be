-- Stand-in for the customer's ERP database: the four views that SIM Licensed Client reads, as tables,
-- with two orders and two invoices from 2025-01-01 on and one of each before it.
-- Plain SQL, one INSERT a row: loads in PostgreSQL, MariaDB and Firebird (see stubs/start).
CREATE TABLE VW_SIM_PEDIDO (identificador_do_pedido VARCHAR(20), codigo_filial VARCHAR(10), codigo_pedido VARCHAR(20),
  email_cliente VARCHAR(60), telefone_cliente VARCHAR(20), data_emissao DATE, tipo_de_moeda VARCHAR(5),
  cpf_cnpj_cliente VARCHAR(20), cpf_cnpj_representante VARCHAR(20), condicoes_pagamento VARCHAR(30),
  observacoes VARCHAR(100), data_hora_atualizacao TIMESTAMP);
CREATE TABLE VW_SIM_PEDIDO_ITEM (identificador_item_pedido VARCHAR(20), identificador_do_pedido VARCHAR(20),
  quantidade NUMERIC(15,3), valor_desconto_unitario NUMERIC(15,2), quantidade_entregue NUMERIC(15,3),
  valor_unitario NUMERIC(15,2), valor_icms NUMERIC(15,2), valor_icms_sub_trib NUMERIC(15,2), valor_ipi NUMERIC(15,2),
  valor_iss NUMERIC(15,2), valor_cofins NUMERIC(15,2), motivo_cancelamento VARCHAR(100),
  codigo_barras_produto VARCHAR(20), data_entrega DATE);
CREATE TABLE VW_SIM_NOTA_FISCAL (identificador_da_nota VARCHAR(20), codigo_filial VARCHAR(10), numero_nota VARCHAR(20),
  serie_nota VARCHAR(5), modelo_nota VARCHAR(5), email_cliente VARCHAR(60), telefone_cliente VARCHAR(20),
  chave_nfe VARCHAR(44), data_de_emissao DATE, data_de_saida DATE, cpf_cnpj_cliente VARCHAR(20),
  cpf_cnpj_transp VARCHAR(20), cif_fob VARCHAR(3), valor_frete NUMERIC(15,2), condicoes_pagamento VARCHAR(30),
  informacoes_adicionais VARCHAR(200), informacoes_complementares VARCHAR(200), motivo_cancelamento VARCHAR(100));
CREATE TABLE VW_SIM_NOTA_FISCAL_ITEM (identificador_item_nota VARCHAR(20), identificador_da_nota VARCHAR(20),
  quantidade NUMERIC(15,3), valor_unitario NUMERIC(15,2), valor_desconto_unitario NUMERIC(15,2), valor_icms NUMERIC(15,2),
  valor_icms_sub_trib NUMERIC(15,2), valor_pis NUMERIC(15,2), valor_ipi NUMERIC(15,2), valor_iss NUMERIC(15,2),
  valor_cofins NUMERIC(15,2), valor_suframa NUMERIC(15,2), codigo_cfop VARCHAR(10), codigo_barras_produto VARCHAR(20),
  serie_da_nota_devolvida VARCHAR(5), modelo_da_nota_devolvida VARCHAR(5), numero_da_nota_devolvida VARCHAR(20),
  identificador_item_pedido VARCHAR(20));
INSERT INTO VW_SIM_PEDIDO VALUES ('P1', '01', '1001', 'ana@cliente.com', '11 90000-0001', '2025-02-10', 'BRL', '12345678000190', '98765432100', '30/60', 'Entregar pela manha', '2025-02-10 09:00:00');
INSERT INTO VW_SIM_PEDIDO VALUES ('P2', '01', '1002', 'bia@cliente.com', '11 90000-0002', '2025-03-05', 'BRL', '22345678000190', '98765432100', 'A vista', NULL, '2025-03-05 14:30:00');
INSERT INTO VW_SIM_PEDIDO VALUES ('P0', '01', '0999', 'caio@cliente.com', '11 90000-0003', '2024-12-20', 'BRL', '32345678000190', '98765432100', '30', NULL, '2024-12-20 10:00:00');
INSERT INTO VW_SIM_PEDIDO_ITEM VALUES ('P1-1', 'P1', 2, 0, 2, 10.50, 1.20, 0, 0.50, 0, 0.30, NULL, '7890000000011', '2025-02-15');
INSERT INTO VW_SIM_PEDIDO_ITEM VALUES ('P1-2', 'P1', 1, 1.00, 0, 99.90, 12.00, 0, 4.99, 0, 3.00, NULL, '7890000000028', NULL);
INSERT INTO VW_SIM_PEDIDO_ITEM VALUES ('P2-1', 'P2', 5, 0, 5, 3.25, 0.39, 0, 0, 0, 0.10, NULL, '7890000000035', '2025-03-10');
INSERT INTO VW_SIM_PEDIDO_ITEM VALUES ('P2-2', 'P2', 3, 0, 0, 7.00, 0.84, 0.20, 0, 0, 0.21, 'Sem estoque', '7890000000042', NULL);
INSERT INTO VW_SIM_PEDIDO_ITEM VALUES ('P0-1', 'P0', 1, 0, 1, 50.00, 6.00, 0, 0, 0, 1.50, NULL, '7890000000059', '2024-12-22');
INSERT INTO VW_SIM_NOTA_FISCAL VALUES ('N1', '01', '5001', '1', '55', 'ana@cliente.com', '11 90000-0001', '35250212345678000190550010000050011000000011', '2025-02-12', '2025-02-12', '12345678000190', '11222333000144', 'CIF', 15.00, '30/60', 'Pedido 1001', NULL, NULL);
INSERT INTO VW_SIM_NOTA_FISCAL VALUES ('N2', '01', '5002', '1', '55', 'bia@cliente.com', '11 90000-0002', '35250322345678000190550010000050021000000022', '2025-03-06', '2025-03-07', '22345678000190', NULL, 'FOB', 0, 'A vista', 'Pedido 1002', NULL, NULL);
INSERT INTO VW_SIM_NOTA_FISCAL VALUES ('N0', '01', '4999', '1', '55', 'caio@cliente.com', '11 90000-0003', '35241232345678000190550010000049991000000033', '2024-12-22', '2024-12-22', '32345678000190', NULL, 'CIF', 8.00, '30', NULL, NULL, NULL);
INSERT INTO VW_SIM_NOTA_FISCAL_ITEM VALUES ('N1-1', 'N1', 2, 10.50, 0, 1.20, 0, 0.14, 0.50, 0, 0.30, 0, '5.102', '7890000000011', NULL, NULL, NULL, 'P1-1');
INSERT INTO VW_SIM_NOTA_FISCAL_ITEM VALUES ('N1-2', 'N1', 1, 99.90, 1.00, 12.00, 0, 1.65, 4.99, 0, 3.00, 0, '5.102', '7890000000028', NULL, NULL, NULL, 'P1-2');
INSERT INTO VW_SIM_NOTA_FISCAL_ITEM VALUES ('N2-1', 'N2', 5, 3.25, 0, 0.39, 0, 0.05, 0, 0, 0.10, 0, '6.108', '7890000000035', NULL, NULL, NULL, 'P2-1');
INSERT INTO VW_SIM_NOTA_FISCAL_ITEM VALUES ('N0-1', 'N0', 1, 50.00, 0, 6.00, 0, 0.83, 0, 0, 1.50, 0, '5.102', '7890000000059', NULL, NULL, NULL, 'P0-1');
