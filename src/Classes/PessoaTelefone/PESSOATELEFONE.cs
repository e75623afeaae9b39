/*
 * Reads active or filtered phone rows for providers, users and people into typed DataTables
 * through the shared Utils search helper, each filtered on an id bound as a parameter and sorted
 * newest first. It also writes phone data on a connection and transaction that the caller
 * supplies. A person's phone table is written after audit parameters are set, and a provider's
 * phone is replaced by inactivating its phones and then inserting one row with the next sequence
 * number. Phone type codes are mapped in both directions between the Dominio.DomTipoTelefone
 * members and integers kept in app settings. Every method catches any exception and throws a new
 * Exception that carries only the original message.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;

using System.Configuration;
using System.Configuration.Install;
using System.Web.Configuration;
using System.Data.OracleClient;

namespace Sincronizador.Classes.PessoaTelefone
{
    public class PESSOATELEFONE
    {
        /// <summary>
        /// Builds a single equality filter on F.PRV_ID, bound to the parameter idProvider. It
        /// selects the provider phone columns plus TELEFONE, which is the area code turned to text
        /// by TO_CHAR and joined to the number. For example, area code 11 and number 33334444 give
        /// "1133334444".
        /// </summary>
        public DsPESSOATELEFONE.PROVIDER_FONEDataTable GetTelefoneProvider
        (string idProvider, string connectionString)
        {
            try
            {
                using (DsPESSOATELEFONE.PROVIDER_FONEDataTable dt = new DsPESSOATELEFONE.PROVIDER_FONEDataTable())
                {
                    Utils.Classes.READ.CamposPesq2 campos = new Utils.Classes.READ.CamposPesq2(1);
                    campos.ListaCampos[0].NomeCampo = "F.PRV_ID"; campos.ListaCampos[0].NomeParametro = "idProvider"; campos.ListaCampos[0].TipoCampo = Utils.Classes.READ.DomTipoCampo.StringTipo; campos.ListaCampos[0].TipoPesquisa = Utils.Classes.READ.DomTipoPesq.Igual; campos.ListaCampos[0].ValorPesquisa = idProvider;

                    StringBuilder sqlCampos = new StringBuilder();
                    sqlCampos.Append("F.PRV_ID AS IDPROVIDER, F.PRVTEL_AREACODE, F.PRVTEL_NUMBER, TO_CHAR(F.PRVTEL_AREACODE) || F.PRVTEL_NUMBER AS TELEFONE, F.TT_ID AS TIPO ");

                    // The helper gets the aliased table, the filter, the select list, an ORDER BY
                    // that puts the highest PRVTEL_SEQNBR first, and a fixed extra condition that
                    // keeps only rows with status 'A'. dt is then returned as the result.
                    Utils.Classes.READ.Pesquisar(dt, "PROVIDERTELEPHONES F", campos, sqlCampos.ToString(), "F.PRVTEL_SEQNBR DESC", "F.PRVTEL_STATUS = 'A'", connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Mirrors GetTelefoneProvider for USERTELEPHONES. It filters on F.USR_ID through the
        /// parameter idUsuario, builds the same joined TELEFONE column, keeps only status 'A' rows
        /// and puts the highest USRTEL_SEQNBR first.
        /// </summary>
        public DsPESSOATELEFONE.USER_FONEDataTable GetTelefoneUsuario
        (string idUsuario, string connectionString)
        {
            try
            {
                using (DsPESSOATELEFONE.USER_FONEDataTable dt = new DsPESSOATELEFONE.USER_FONEDataTable())
                {
                    Utils.Classes.READ.CamposPesq2 campos = new Utils.Classes.READ.CamposPesq2(1);
                    campos.ListaCampos[0].NomeCampo = "F.USR_ID"; campos.ListaCampos[0].NomeParametro = "idUsuario"; campos.ListaCampos[0].TipoCampo = Utils.Classes.READ.DomTipoCampo.StringTipo; campos.ListaCampos[0].TipoPesquisa = Utils.Classes.READ.DomTipoPesq.Igual; campos.ListaCampos[0].ValorPesquisa = idUsuario;

                    StringBuilder sqlCampos = new StringBuilder();
                    sqlCampos.Append("F.USR_ID, F.USRTEL_AREACODE, F.USRTEL_NUMBER, TO_CHAR(F.USRTEL_AREACODE) || F.USRTEL_NUMBER AS TELEFONE, F.TT_ID AS TIPO ");

                    Utils.Classes.READ.Pesquisar(dt, "USERTELEPHONES F", campos, sqlCampos.ToString(), "F.USRTEL_SEQNBR DESC", "F.USRTEL_STATUS = 'A'", connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Filters on both IDPESSOA and SITUACAO with equality, so a row must match both values.
        /// TELEFONE is cleaned in SQL by removing '(', ')', '-' and spaces, which turns "(11)
        /// 3333-4444" into "1133334444".
        /// </summary>
        public DsPESSOATELEFONE.PESSOATELEFONEDataTable GetPessoaTelefone(string idPessoa, string situacao, string connectionString)
        {
            try
            {
                using (DsPESSOATELEFONE.PESSOATELEFONEDataTable dt = new DsPESSOATELEFONE.PESSOATELEFONEDataTable())
                {
                    Utils.Classes.READ.CamposPesq2 campos = new Utils.Classes.READ.CamposPesq2(2);
                    campos.ListaCampos[0].NomeCampo = "P.IDPESSOA"; campos.ListaCampos[0].NomeParametro = "idpessoa"; campos.ListaCampos[0].TipoCampo = Utils.Classes.READ.DomTipoCampo.StringTipo; campos.ListaCampos[0].TipoPesquisa = Utils.Classes.READ.DomTipoPesq.Igual; campos.ListaCampos[0].ValorPesquisa = idPessoa;
                    campos.ListaCampos[1].NomeCampo = "P.SITUACAO"; campos.ListaCampos[1].NomeParametro = "situacao"; campos.ListaCampos[1].TipoCampo = Utils.Classes.READ.DomTipoCampo.StringTipo; campos.ListaCampos[1].TipoPesquisa = Utils.Classes.READ.DomTipoPesq.Igual; campos.ListaCampos[1].ValorPesquisa = situacao;

                    StringBuilder sqlCampos = new StringBuilder();
                    sqlCampos.Append("P.IDPESSOA, P.IDPESSOATELEFONE, REPLACE(REPLACE(REPLACE(REPLACE(P.TELEFONE, '(',''),')',''),'-',''),' ','') AS TELEFONE, P.TIPO, P.IDPESSOAENDERECO, P.SITUACAO ");

                    // The extra condition is null, so only the two parameter filters restrict the
                    // rows, and the newest IDPESSOATELEFONE comes first.
                    Utils.Classes.READ.Pesquisar(dt, "PESSOATELEFONE P", campos, sqlCampos.ToString(), "P.IDPESSOATELEFONE DESC", null, connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Inclui / Atualiza Pessoa Telefone
        /// </summary>
        /// <param name="dtTelefone"></param>
        /// <param name="cnx"></param>
        /// <param name="tran"></param>
        /// <param name="idEmpresaLogada"></param>
        /// <param name="idUsuarioLogado"></param>
        /// <param name="siglaModulo"></param>
        /// <param name="userHostName"></param>
        /// <param name="url"></param>
        public void AtualizarPessoaTelefone(DataTable dtTelefone, OracleConnection cnx, OracleTransaction tran, decimal idEmpresaLogada, decimal idUsuarioLogado, string siglaModulo, string userHostName, string url)
        {
            try
            {
                // The action code 4 is passed to the audit setup below, together with the caller's
                // connection and transaction.
                int acao = 4; //Altera
                Sincronizador.Classes.Auditoria.AUDITORIA auditoria = new Classes.Auditoria.AUDITORIA();
                // Audit parameters are set on the same connection and transaction before the
                // write, so they are in place when Gravar runs.
                auditoria.SetarParametrosAuditoriaOracle(idEmpresaLogada.ToString(), idUsuarioLogado.ToString(), siglaModulo, userHostName, url, "s", cnx, acao, tran);

                // Writes dtTelefone on the caller's connection and transaction. No commit or
                // rollback happens here, so the caller holding tran decides the outcome.
                Utils.Classes.Utilitarios.Gravar(dtTelefone, cnx, tran);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        
        /// <summary>
        /// Inclui / Atualiza Provider Telephones
        /// </summary>
        /// <param name="idProvider"></param>
        /// <param name="dr"></param>
        /// <param name="dataAcao"></param>
        /// <param name="nomeUsuarioAcao"></param>
        /// <param name="cnx"></param>
        /// <param name="tran"></param>
        public void AtualizarProviderTelephones(decimal idProvider, DsPESSOATELEFONE.PESSOATELEFONERow dr, DateTime dataAcao, string nomeUsuarioAcao, OracleConnection cnx, OracleTransaction tran)
        {
            // Added to the last stored sequence number to get the new one, and used alone when the
            // provider has no sequence yet.
            int count = 1;
            try
            {
                //Setar Connection e Transaction
                Sincronizador.Classes.PessoaTelefone.DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter ptEdit = new Classes.PessoaTelefone.DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter();
                // ptEdit performs the inactivation and the insert. It shares cnx and tran so that
                // both steps belong to the caller's transaction.
                ptEdit.Connection = cnx; ptEdit.Transaction = tran;
                
                // Recuperar o Ultimo SeqNbr cadastrado
                Sincronizador.Classes.PessoaTelefone.DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter pt = new Classes.PessoaTelefone.DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter();
                // A second adapter on the same connection and transaction. It is used only to read
                // the provider's last sequence number.
                pt.Connection = cnx; pt.Transaction = tran;
                
                // Converts the row's domain type code into the value from settings; the result is
                // stored in tipoTelefoneVTManager for the insert.
                int tipoTelefoneVTManager = GetTipoTelefoneDeVTManagerParaProdata(Convert.ToInt32(dr.TIPO));
                decimal? areaCode = null;
                try
                {
                    // Only a 14-character value shaped like "(11) 3333-4444" has an area code,
                    // taken from characters 1 and 2 (here 11). Any other length, or a failed
                    // conversion, leaves areaCode null.
                    if (dr.TELEFONE.Length == 14)
                        areaCode = Convert.ToDecimal(dr.TELEFONE.Substring(1, 2));
                }
                catch
                {
                    areaCode = null;
                }
                
                // Called with the action date and user before the new row is inserted, so the new
                // row does not yet exist when this runs.
                ptEdit.InativaTelefoneByProvider(dataAcao, nomeUsuarioAcao, idProvider);

                // A null result gives sequence 1. A last sequence of 3 gives 4.
                decimal? ultimaSeq = pt.GetUltimaSeqTelByProvider(idProvider);
                decimal seqNbr = ultimaSeq.HasValue ? ultimaSeq.Value + count : count;
                // A 14-character "(11) 3333-4444" value gives the number from characters 5 to 13
                // with the dash removed; any other value is sent whole with dashes removed.
                ptEdit.Insert(idProvider, tipoTelefoneVTManager, seqNbr, areaCode, (dr.TELEFONE.Length == 14) ? dr.TELEFONE.Substring(5, 9).Replace("-", "") : dr.TELEFONE.Replace("-", ""), "A", dataAcao, nomeUsuarioAcao);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Método retorna o tipo de telefone do VTManager a partir do tipo de telefone Prodata
        /// </summary>
        /// <param name="idTipoTelefonePRODATA"></param>
        /// <returns>int</returns>
        public int GetTipoTelefoneDeProdataParaVTManager(int idTipoTelefonePRODATA)
        {
            try
            {
                // The executable's configuration file is opened again on every call, so changes to
                // the setting values show up without a restart.
                System.Configuration.Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);

                // Compares the input with the residential, commercial, mobile and fax settings in
                // that order, and the first match wins. If two settings share a value, the earlier
                // one is chosen. An unmatched code falls back to Residencial. A missing key leaves
                // the indexer null, and a non-numeric value fails in Convert.ToInt32; either error
                // reaches the catch. Each member's GetHashCode is used as its integer code.
                if (idTipoTelefonePRODATA == Convert.ToInt32((Convert.ToString(config.AppSettings.Settings["idTipoTelefoneResidencialProdata"].Value))))
                    return Dominio.DomTipoTelefone.Residencial.GetHashCode();
                else if (idTipoTelefonePRODATA == Convert.ToInt32((Convert.ToString(config.AppSettings.Settings["idTipoTelefoneComercialProdata"].Value))))
                    return Dominio.DomTipoTelefone.Comercial.GetHashCode();
                else if (idTipoTelefonePRODATA == Convert.ToInt32((Convert.ToString(config.AppSettings.Settings["idTipoTelefoneCelularProdata"].Value))))
                    return Dominio.DomTipoTelefone.Celular.GetHashCode();
                else if (idTipoTelefonePRODATA == Convert.ToInt32((Convert.ToString(config.AppSettings.Settings["idTipoTelefoneFaxProdata"].Value))))
                    return Dominio.DomTipoTelefone.Fax.GetHashCode();
                else
                    return Dominio.DomTipoTelefone.Residencial.GetHashCode();
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Método retorna o tipo de telefone do Prodata a partir do tipo de telefone VTManager
        /// </summary>
        /// <param name="idTipoTelefoneVTManager"></param>
        /// <returns>int</returns>
        public int GetTipoTelefoneDeVTManagerParaProdata(int idTipoTelefoneVTManager)
        {
            try
            {
                // Reads the same four setting keys as GetTipoTelefoneDeProdataParaVTManager, but
                // in the opposite direction.
                System.Configuration.Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);

                // Matches the input against each domain member's GetHashCode and returns the
                // matching setting. For example, the Celular code returns the value of
                // idTipoTelefoneCelularProdata. Any other code returns the residential setting.
                if (idTipoTelefoneVTManager == Dominio.DomTipoTelefone.Residencial.GetHashCode())
                    return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["idTipoTelefoneResidencialProdata"].Value));
                else if (idTipoTelefoneVTManager == Dominio.DomTipoTelefone.Comercial.GetHashCode())
                    return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["idTipoTelefoneComercialProdata"].Value));
                else if (idTipoTelefoneVTManager == Dominio.DomTipoTelefone.Celular.GetHashCode())
                    return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["idTipoTelefoneCelularProdata"].Value));
                else if (idTipoTelefoneVTManager == Dominio.DomTipoTelefone.Fax.GetHashCode())
                    return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["idTipoTelefoneFaxProdata"].Value));
                else
                    return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["idTipoTelefoneResidencialProdata"].Value));
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
    }
}
