-- Configurações e bancos que o serviço de retorno bancário lê. Os endereços apontam para o
-- stand-in dos bancos (stubs/) em 127.0.0.1:18085 e as pastas para /var/tmp/dalmera; o
-- README diz quais linhas trocar para os bancos reais.

-- BANCO: 756 Sicoob, 001 Banco do Brasil, 104 Caixa Econômica.
INSERT INTO banco (ban_id, nrbco) VALUES (1, '756'), (2, '001'), (3, '104');

INSERT INTO configuracoes (nome, tipo, valor) VALUES
    ('BANCOS.PIX', 'String', 'SICOOB'),
    ('TYPE.SCOPE.SICOOB', 'String', 'boletoHibrido'),
    ('arrecadacao.automatico.sicoob.sleep', 'Número Inteiro', '500'),
    ('arrecadacao.automatico.sicoob', 'String', 'S'),
    ('arrecadacao.automatico.bancodobrasil', 'String', 'S'),
    ('arrecadacao.automatico.caixaeconomica', 'String', 'S'),

    ('URL.TOKEN.SICOOB', 'String', 'http://127.0.0.1:18085/sicoob/token'),
    ('CLIENTID.SICOOB', 'String', 'dalmera-sicoob'),
    ('PATH.CERTIFICADO.SICOOB', 'String', '/var/tmp/dalmera/sicoob.pfx'),
    ('PASSWORD.CERTIFICADO.SICOOB', 'String', 'dalmera'),
    ('PATH.CERTIFICADO.TRUSTEDSERVER.SICOOB', 'String', ''),
    ('NUMEROCONTRATO.GERARBOLETO.SICOOB', 'Número Inteiro', '25546454'),
    ('URL.SOLICITARMOVIMENTACAOCARTEIRACOBRANCAREGISTRADABENEFICIARIOINFORMADO.SICOOB', 'String', 'http://127.0.0.1:18085/sicoob/cobranca/boletos/solicitacoes/movimentacao'),
    ('URL.CONSULTARSITUACAOSOLICITACAOMOVIMENTACAO.SICOOB', 'String', 'http://127.0.0.1:18085/sicoob/cobranca/boletos/solicitacoes/movimentacao'),
    ('URL.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB', 'String', 'http://127.0.0.1:18085/sicoob/cobranca/boletos/movimentacao-download'),
    ('URL.CONSULTAPIXPORDATA.SICOOB', 'String', 'http://127.0.0.1:18085/sicoob/pix/cob'),
    ('URL.BAIXABOLETO.SICOOB', 'String', 'http://127.0.0.1:18085/sicoob/cobranca/boletos'),
    ('URL.BAIXAPIX.SICOOB', 'String', 'http://127.0.0.1:18085/sicoob/pix/cob'),
    ('CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB', 'String', '/var/tmp/dalmera/sicoob/download/'),
    ('CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO.SICOOB', 'String', '/var/tmp/dalmera/sicoob/arquivo/'),

    ('URL.TOKEN.BANCODOBRASIL', 'String', 'http://127.0.0.1:18085/bb/oauth/token'),
    ('BASIC.BANCODOBRASIL', 'String', 'ZGFsbWVyYS1iYjpzZWdyZWRv'),
    ('GWDEVAPPKEY.BANCODOBRASIL', 'String', 'dalmera-app-key'),
    ('URL.COBRANCA.BANCODOBRASIL', 'String', 'http://127.0.0.1:18085/bb/cobrancas/v2'),
    ('AGENCIABENEFICIARIO.BANCODOBRASIL', 'Número Inteiro', '452'),
    ('CONTABENEFICIARIO.BANCODOBRASIL', 'Número Inteiro', '123873'),
    ('NUMEROCONVENIO.BANCODOBRASIL', 'Número Inteiro', '3128557'),
    ('CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.BANCODOBRASIL', 'String', '/var/tmp/dalmera/bancodobrasil/download/'),
    ('CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO.BANCODOBRASIL', 'String', '/var/tmp/dalmera/bancodobrasil/arquivo/'),

    ('URL.TOKEN.CAIXAECONOMICA', 'String', 'http://127.0.0.1:18085/caixa/token'),
    ('CLIENTID.CAIXAECONOMICA', 'String', 'dalmera-caixa'),
    ('CLIENTSECRET.CAIXAECONOMICA', 'String', 'segredo-caixa'),
    ('URL.COBRANCA.CAIXAECONOMICA', 'String', 'http://127.0.0.1:18085/caixa/cobranca'),
    ('CODIGOBENEFICIARIO.CAIXAECONOMICA', 'String', '123456'),
    ('CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.CAIXAECONOMICA', 'String', '/var/tmp/dalmera/caixaeconomica/download/'),
    ('CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO.CAIXAECONOMICA', 'String', '/var/tmp/dalmera/caixaeconomica/arquivo/');
