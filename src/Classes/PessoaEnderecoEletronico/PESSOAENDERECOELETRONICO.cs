/*
 * Reads and writes electronic addresses for providers, users and people. Each read builds one or
 * two equality filters with CamposPesq2, then passes the table name, the returned columns, the
 * sort order and an optional fixed condition to Pesquisar, which fills a typed table from the
 * Dataset that the method returns. The write method first sets audit parameters on the caller's
 * Oracle connection and transaction, then saves the changed rows through Utilitarios.Gravar. Every
 * method catches any exception and throws a plain Exception that carries only the original
 * message.
 */
using System;
using System.Data;
using System.Text;
using System.Web.UI.WebControls;
using System.Data.OracleClient;
using static Utils.Classes.READ;
using Utils.Classes;
using Utils;

namespace Sincronizador.Classes.PessoaEnderecoEletronico
{
    public class PESSOAENDERECOELETRONICO
    {

        public DsPESSOAENDERECOELETRONICO.PROVIDER_EMAILDataTable GetEmailProvider(String idProvider,String connectionString)
        {
            try
            {
                using (DsPESSOAENDERECOELETRONICO.PROVIDER_EMAILDataTable dt = new DsPESSOAENDERECOELETRONICO.PROVIDER_EMAILDataTable())
                {

                    // One filter slot: the only condition is E.PRV_ID equal to idProvider, sent as
                    // a text parameter named idProvider.
                    CamposPesq2 campos = new CamposPesq2(1);
                    campos.ListaCampos[0].NomeCampo = "E.PRV_ID";
                    campos.ListaCampos[0].NomeParametro = "idProvider";

                    campos.ListaCampos[0].TipoCampo = DomTipoCampo.TEXTO;
                    campos.ListaCampos[0].TipoPesquisa = DomTipoPesq.IGUAL;
                    campos.ListaCampos[0].ValorPesquisa = idProvider;

                    StringBuilder colunasRetorno = new StringBuilder();
                    // The aliases IDPROVIDER, DESCRICAO and TIPO give the provider and user
                    // queries the same column names.
                    colunasRetorno.Append("E.PRV_ID AS IDPROVIDER, E.PRVEM_ACCOUNT as DESCRICAO, E.EMT_ID as TIPO ");
                    // The fixed condition keeps only rows whose status is 'A'. Sorting by sequence
                    // number descending puts the highest sequence number first.
                    Pesquisar(dt, "PROVIDEREMAILS E", campos, colunasRetorno.ToString(), "E.PRVEM_SEQNBR DESC", "E.PRVEM_STATUS = 'A'", connectionString);

                    return dt;

                }
            }
            catch (Exception ex)
            {
                // Callers get a plain Exception with the message only, not the original exception
                // type.
                throw new Exception(ex.Message);
            }
        }

        public DsPESSOAENDERECOELETRONICO.USER_EMAILDataTable GetEmailUsuario(String idUsuario, String connectionString)
        {
            try
            {
                using (DsPESSOAENDERECOELETRONICO.USER_EMAILDataTable dt = new DsPESSOAENDERECOELETRONICO.USER_EMAILDataTable())
                {

                    CamposPesq2 campos = new CamposPesq2(1);
                    campos.ListaCampos[0].NomeCampo = "E.USR_ID";
                    campos.ListaCampos[0].NomeParametro = "idUsuario";

                    campos.ListaCampos[0].TipoCampo = DomTipoCampo.TEXTO;
                    campos.ListaCampos[0].TipoPesquisa = DomTipoPesq.IGUAL;
                    campos.ListaCampos[0].ValorPesquisa = idUsuario;

                    StringBuilder colunasRetorno = new StringBuilder();
                    // USR_ID is also returned under the alias IDPROVIDER, so code that reads this
                    // table uses the same column name as for providers.
                    colunasRetorno.Append("E.USR_ID AS IDPROVIDER, E.USREM_ACCOUNT as DESCRICAO, E.EMT_ID as TIPO ");
                    // As in the provider query, only rows with status 'A' are returned, highest
                    // sequence number first.
                    Pesquisar(dt, "USEREMAILS E", campos, colunasRetorno.ToString(), "E.USREM_SEQNBR DESC", "E.USREM_STATUS = 'A'", connectionString);

                    return dt;

                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }



        public DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable GetPessoaEnderecoEletronico(String idPessoa,String situacao,String connectionString)
        {
            try
            {
                using (DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable dt = new DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable())
                {

                    // Two filter slots are combined: the person id and the situacao value must
                    // both match exactly.
                    CamposPesq2 campos = new CamposPesq2(2);
                    campos.ListaCampos[0].NomeCampo = "E.IDPESSOA";
                    campos.ListaCampos[0].NomeParametro = "idpessoa";

                    campos.ListaCampos[0].TipoCampo = DomTipoCampo.TEXTO;
                    campos.ListaCampos[0].TipoPesquisa = DomTipoPesq.IGUAL;
                    campos.ListaCampos[0].ValorPesquisa = idPessoa;

                    campos.ListaCampos[1].NomeCampo = "E.SITUACAO";
                    campos.ListaCampos[1].NomeParametro = "situacao";

                    campos.ListaCampos[1].TipoCampo = DomTipoCampo.TEXTO;
                    campos.ListaCampos[1].TipoPesquisa = DomTipoPesq.IGUAL;
                    campos.ListaCampos[1].ValorPesquisa = situacao;

                    StringBuilder colunasRetorno = new StringBuilder();
                    colunasRetorno.Append("E.IDPESSOA, E.IDPESSOAENDERECOELETRONICO, E.DESCRICAO, E.TIPO, E.PRINCIPAL, E.SITUACAO ");
                    // No fixed condition is passed, so situacao is the only status filter. Rows
                    // come highest IDPESSOAENDERECOELETRONICO first.
                    Pesquisar(dt, "PESSOAENDERECOELETRONICO E", campos, colunasRetorno.ToString(), "E.IDPESSOAENDERECOELETRONICO DESC", null, connectionString);

                    return dt;

                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }



        // Método para atualizar os registros de endereços eletrônicos de pessoas, com auditoria
        public void AtualizarPessoaEnderecoTelefone(DataTable dtEnderecoEletronico, OracleConnection cnx, OracleTransaction tran, decimal idEmpresaLogada, decimal idUsuarioLogado, string siglaModulo, string userHostName, string url)
        {
            try
            {
                // The count 4 and the flag "s" are passed to SetarParametrosAuditoriaOracle as
                // they stand.
                int parametrosAuditoria = 4;
                Classes.Auditoria.AUDITORIA efetuarAuditoria = new Classes.Auditoria.AUDITORIA();
                // This runs before Gravar on the same connection and transaction, so the audit
                // parameters are already set when the rows are written.
                efetuarAuditoria.SetarParametrosAuditoriaOracle(idEmpresaLogada.ToString(), idUsuarioLogado.ToString(), siglaModulo, userHostName, url, "s", cnx, parametrosAuditoria, tran);
                // The write takes part in the caller's transaction. Committing or rolling back is
                // up to the caller.
                Utilitarios.Gravar(dtEnderecoEletronico, cnx, tran);
            }
            catch (Exception ex)
            {
                // Any failure, in the audit setup or in the write, reaches the caller as a plain
                // Exception with the message only.
                throw new Exception(ex.Message);
            }
        }
    }
}
