/*
 * Reads address rows for providers, users and people into typed DataTables, saves address changes
 * inside an Oracle transaction after setting audit parameters, and converts address-type codes
 * between two numbering schemes using app settings. Each read method fills a CamposPesq2 list with
 * equality filters (column, parameter name, value type, value) and builds a select list with
 * aliases. It passes these, with an order and an optional extra WHERE fragment, to READ.Pesquisar,
 * which fills the table. Every method catches any failure and throws a new Exception that keeps
 * only the original message.
 */
using System;
using System.Data;
using System.Configuration;
using System.Data.OleDb;
using System.Data.OracleClient;
using System.Configuration;
using System.Text;

using Utils.Classes;
using Dominio;

namespace Sincronizador.Classes.PessoaEndereco
{
    public class PESSOAENDERECO
    {
        #region Métodos De Pesquisar

        /// <summary>
        /// Returns the active ('A') addresses of one provider, highest sequence number first;
        /// idProvider is sent as an integer-typed filter value.
        /// </summary>
        public DsPESSOAENDERECO.PROVIDER_ENDERECODataTable GetEnderecoProvider(string idProvider, string connectionString)
        {
            try
            {
                using (DsPESSOAENDERECO.PROVIDER_ENDERECODataTable dt = new DsPESSOAENDERECO.PROVIDER_ENDERECODataTable())
                {
                    // A list with one slot, so only index 0 is filled.
                    READ.CamposPesq2 camposPesq = new READ.CamposPesq2(1);
                    camposPesq.ListaCampos[0].NomeCampo = "E.PRV_ID";
                    camposPesq.ListaCampos[0].NomeParametro = "idProvider";
                    camposPesq.ListaCampos[0].TipoCampo = READ.DomTipoCampo.Inteiro;
                    camposPesq.ListaCampos[0].TipoPesquisa = READ.DomTipoPesq.igual;
                    camposPesq.ListaCampos[0].ValorPesquisa = idProvider;

                    StringBuilder campos = new StringBuilder();
                    // The aliases rename the source columns, for example PRVADD_ZIP to CEP and
                    // PRVADD_ADDRESS to LOGRADOURO.
                    campos.Append("E.PRV_ID AS IDPROVIDER, E.AT_ID AS IDTIPOENDERECO, E.ST_CODE AS UF, E.PRVADD_ADDRESS AS LOGRADOURO, ");
                    campos.Append("E.PRVADD_ADDNBR AS NUMERO, E.PRVADD_ADDCOMP AS COMPLEMENTO, E.PRVADD_DISTRICT AS BAIRRO, E.PRVADD_CITY AS CIDADE, E.PRVADD_ZIP AS CEP ");

                    // Arguments in order are the table to fill, the FROM source, the filters, the
                    // select list, the ORDER BY, the extra condition and the connection string.
                    Utils.Classes.READ.Pesquisar(dt, "PROVIDERADDRESSES E", camposPesq, campos.ToString(), "E.PRVADD_SEQNBR DESC", "E.PRVADD_STATUS = 'A'", connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new System.Exception(ex.Message);
            }
        }

        /// <summary>
        /// Filters by both user and address type, so the result holds only addresses of the
        /// requested type for that user.
        /// </summary>
        public DsPESSOAENDERECO.USER_ENDERECODataTable GetEnderecoUsuario(string idUsuario, string connectionString, string idTipoEndereco)
        {
            try
            {
                using (DsPESSOAENDERECO.USER_ENDERECODataTable dt = new DsPESSOAENDERECO.USER_ENDERECODataTable())
                {
                    // Two slots: user id at index 0 and address type at index 1, both
                    // integer-typed equality filters.
                    READ.CamposPesq2 camposPesq = new READ.CamposPesq2(2);
                    camposPesq.ListaCampos[0].NomeCampo = "U.USR_ID";
                    camposPesq.ListaCampos[0].NomeParametro = "idusuario";
                    camposPesq.ListaCampos[0].TipoCampo = READ.DomTipoCampo.Inteiro;
                    camposPesq.ListaCampos[0].TipoPesquisa = READ.DomTipoPesq.igual;
                    camposPesq.ListaCampos[0].ValorPesquisa = idUsuario;

                    camposPesq.ListaCampos[1].NomeCampo = "U.AT_ID";
                    camposPesq.ListaCampos[1].NomeParametro = "idtipo";
                    camposPesq.ListaCampos[1].TipoCampo = READ.DomTipoCampo.Inteiro;
                    camposPesq.ListaCampos[1].TipoPesquisa = READ.DomTipoPesq.igual;
                    camposPesq.ListaCampos[1].ValorPesquisa = idTipoEndereco;

                    StringBuilder campos = new StringBuilder();
                    campos.Append("U.USR_ID, U.AT_ID AS IDTIPOENDERECO, U.ST_CODE AS UF, U.USRADD_ADDRESS AS LOGRADOURO, ");
                    campos.Append("U.USRADD_ADDNBR AS NUMERO, U.USRADD_ADDCOMP AS COMPLEMENTO, U.USRADD_DISTRICT AS BAIRRO, U.USRADD_CITY AS CIDADE, U.USRADD_ZIP AS CEP ");

                    StringBuilder ComplementoWhere = new StringBuilder();
                    // The correlated subquery keeps only the row whose sequence number is the
                    // highest among that user's active addresses of the same type. For example,
                    // with sequences 1, 2 and 3 where 3 is inactive, only 2 is returned. Only a
                    // tie on that maximum would give more than one row per user and type.
                    ComplementoWhere.Append("(U.USRADD_STATUS = 'A') AND (U.USRADD_SEQNBR IN (SELECT MAX(X.USRADD_SEQNBR) FROM USERADDRESSES X WHERE X.USR_ID = U.USR_ID AND X.USRADD_STATUS = 'A' AND X.AT_ID = U.AT_ID))");

                    Utils.Classes.READ.Pesquisar(dt, "USERADDRESSES U", camposPesq, campos.ToString(), "U.USRADD_SEQNBR DESC", ComplementoWhere.ToString(), connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new System.Exception(ex.Message);
            }
        }

        /// <summary>
        /// Returns a person's addresses filtered by id, which is string-typed, and by situacao,
        /// which is integer-typed, newest IDPESSOAENDERECO first.
        /// </summary>
        public DsPESSOAENDERECO.PESSOAENDERECODataTable GetPessoaEndereco(string idPessoa, string situacao, string connectionString)
        {
            try
            {
                using (DsPESSOAENDERECO.PESSOAENDERECODataTable dt = new DsPESSOAENDERECO.PESSOAENDERECODataTable())
                {
                    READ.CamposPesq2 camposPesq = new READ.CamposPesq2(2);
                    camposPesq.ListaCampos[0].NomeCampo = "P.IDPESSOA";
                    camposPesq.ListaCampos[0].NomeParametro = "idpessoa";
                    camposPesq.ListaCampos[0].TipoCampo = READ.DomTipoCampo.String;
                    camposPesq.ListaCampos[0].TipoPesquisa = READ.DomTipoPesq.igual;
                    camposPesq.ListaCampos[0].ValorPesquisa = idPessoa;

                    camposPesq.ListaCampos[1].NomeCampo = "P.SITUACAO";
                    camposPesq.ListaCampos[1].NomeParametro = "situacao";
                    camposPesq.ListaCampos[1].TipoCampo = READ.DomTipoCampo.Inteiro;
                    camposPesq.ListaCampos[1].TipoPesquisa = READ.DomTipoPesq.igual;
                    camposPesq.ListaCampos[1].ValorPesquisa = situacao;

                    StringBuilder campos = new StringBuilder();
                    campos.Append("P.IDPESSOA, P.IDPESSOAENDERECO, P.IDPAIS, P.UF, P.IDMUNICIPIO, P.LOGRADOURO, P.NUMERO, P.BAIRRO, P.COMPLEMENTO, P.CEP, P.SITUACAO, P.PRINCIPAL, P.TIPO, M.NOME AS NOMEMUNICIPIO ");

                    // The LEFT JOIN keeps addresses whose IDMUNICIPIO has no match, and
                    // NOMEMUNICIPIO is null for them. No extra condition is passed here.
                    Utils.Classes.READ.Pesquisar(dt, "PESSOAENDERECO P LEFT JOIN MUNICIPIO M ON P.IDMUNICIPIO = M.IDMUNICIPIO", camposPesq, campos.ToString(), "P.IDPESSOAENDERECO DESC", null, connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new System.Exception(ex.Message);
            }
        }
        #endregion

        #region Métodos De Atualizar        
        /// <summary>
        /// Writes the rows of dtEndereco through Utilitarios.Gravar on the caller's connection and
        /// transaction. This method never commits or rolls back tran, so the caller decides the
        /// outcome.
        /// </summary>
        public void AtualizarPessoaEndereco(DataTable dtEndereco, System.Data.OracleClient.OracleConnection cnx, System.Data.OracleClient.OracleTransaction tran, decimal idEmpresaLogada, decimal idUsuarioLogado, string siglaModulo, string userHostName, string url)
        {
            try
            {
                // Action code passed unchanged to the audit setup.
                int acao = 4;
                Auditoria.AUDITORIA auditoria = new Auditoria.AUDITORIA();
                // The audit parameters are set on the same connection and transaction before
                // Gravar runs, so they are in place when the rows are written.
                auditoria.SetarParametrosAuditoriaOracle(idEmpresaLogada.ToString(), idUsuarioLogado.ToString(), siglaModulo, userHostName, url, "s", cnx, acao, tran);

                Utils.Classes.Utilitarios.Gravar(dtEndereco, cnx, tran, true);
            }
            catch (System.Exception ex)
            {
                throw new System.Exception(ex.Message);
            }
        }

        #endregion

        #region Métodos De Específicos

        /// <summary>
        /// Compares the incoming id with three settings in a fixed order: residential, then
        /// commercial, then particular. The first match wins, so if two settings share a value, the
        /// earlier one is chosen. An id that matches none falls back to Residencial. The
        /// configuration is reopened on every call. A missing key makes Settings[key] null, and the
        /// exception that follows is rethrown with only its message.
        /// </summary>
        public int GetTipoEnderecoDeNORVORIOParaVTManager(int idTipoEnderecoNORVORIO)
        {
            try
            {
                System.Configuration.Configuration config = System.Configuration.ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);

                if (idTipoEnderecoNORVORIO == System.Convert.ToInt32(System.Convert.ToString(config.AppSettings.Settings["idTipoEnderecoResidencialNorvorio"].Value)))
                {
                    DomTipoEndereco tipoEnderecoVTManger = DomTipoEndereco.Residencial;
                    // For an int-based enum, GetHashCode returns the member's underlying integer.
                    // For example, if idTipoEnderecoResidencialNorvorio holds 7, an input of 7
                    // returns Residencial's integer value.
                    return tipoEnderecoVTManger.GetHashCode();
                }
                else if (idTipoEnderecoNORVORIO == System.Convert.ToInt32(System.Convert.ToString(config.AppSettings.Settings["idTipoEnderecoComercialNorvorio"].Value)))
                {
                    DomTipoEndereco tipoEnderecoVTManger = DomTipoEndereco.Comercial;
                    return tipoEnderecoVTManger.GetHashCode();
                }
                else if (idTipoEnderecoNORVORIO == System.Convert.ToInt32(System.Convert.ToString(config.AppSettings.Settings["idTipoEnderecoParticularNorvorio"].Value)))
                {
                    DomTipoEndereco tipoEnderecoVTManger = DomTipoEndereco.Particular;
                    return tipoEnderecoVTManger.GetHashCode();
                }
                // Any unmatched code is treated as residential instead of raising an error.
                DomTipoEndereco tipoEndereco = DomTipoEndereco.Residencial;
                return tipoEndereco.GetHashCode();
            }
            catch (Exception ex)
            {
                throw new System.Exception(ex.Message);
            }

        }

        /// <summary>
        /// Does the reverse of GetTipoEnderecoDeNORVORIOParaVTManager by comparing the input with
        /// the enum's integer values. It returns the matching setting converted to int, and a
        /// setting that is not numeric throws.
        /// </summary>
        public int GetTipoEnderecoDeVTManagerParaNORVORIO(int idTipoEnderecoVTManager)
        {
            try
            {
                System.Configuration.Configuration config = System.Configuration.ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);

                if (idTipoEnderecoVTManager == DomTipoEndereco.Residencial.GetHashCode())
                {
                    return System.Convert.ToInt32(config.AppSettings.Settings["idTipoEnderecoResidencialNorvorio"].Value);
                }
                else if (idTipoEnderecoVTManager == DomTipoEndereco.Comercial.GetHashCode())
                {
                    return System.Convert.ToInt32(config.AppSettings.Settings["idTipoEnderecoComercialNorvorio"].Value);
                }
                else if (idTipoEnderecoVTManager == DomTipoEndereco.Particular.GetHashCode())
                {
                    return System.Convert.ToInt32(System.Convert.ToString(config.AppSettings.Settings["idTipoEnderecoParticularNorvorio"].Value));
                }
                // An unknown VTManager code maps to the residential setting, the same fallback the
                // other direction uses.
                return System.Convert.ToInt32(config.AppSettings.Settings["idTipoEnderecoResidencialNorvorio"].Value);
            }
            catch (Exception ex)
            {
                throw new System.Exception(ex.Message);
            }

        }

        #endregion
    }
}
