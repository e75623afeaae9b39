/*
 * Reads provider records and local school records from Oracle into typed DataTables, and writes
 * one local school row with audit context set first. Both readers build three text pieces (select
 * list, FROM joins, WHERE filter) and hand them with the connection string to READ.Pesquisar,
 * which fills the table. The provider query aliases its columns to the names used by the local
 * school query, so both results describe the same fields. AtualizarEscLocal needs the caller's
 * open connection and transaction, which it uses for both the audit call and the write.
 */
using Utils.Classes;
using System;
using System.Data.OracleClient;
using System.Text;

namespace Sincronizador.Classes.EscLocal
{
    public class ESCLOCAL
    {
        public DsESCLOCAL.PROVIDERS_CONSULTADataTable GetProvider(string connectionString, DateTime dataUltimaSincronizacao, string nomeUsuarioNorvorio)
        {
            try
            {
                using (DsESCLOCAL.PROVIDERS_CONSULTADataTable dtResultado = new DsESCLOCAL.PROVIDERS_CONSULTADataTable())
                {
                    READ.CamposPesq2 camposPesq = new READ.CamposPesq2(0);
                    StringBuilder sql = new StringBuilder();
                    StringBuilder From = new StringBuilder();
                    StringBuilder sqlWhere = new StringBuilder();

                    // The provider id is exposed as IDINTEGRACAO, the same column name GetEscLocal
                    // reads from ESCLOCAL.
                    sql.AppendLine("P.PRV_ID AS IDINTEGRACAO, P.PRV_DESC AS NOMEPESSOA, P.PRV_SHORTDESC AS NOMEFANTASIA, P.PRV_CONTACT AS NOMECONTATO, P.PRV_COMMENT AS OBSERVACAO, P.PRV_CONTACTDEPARTMENT AS DEPARTAMENTOCONTATO, ");
                    // Each scalar subquery must return at most one active document of the type per
                    // provider, or Oracle raises an error. A provider with none gets a null IDINEP
                    // or CNPJ.
                    sql.AppendLine("(SELECT D.PRVDOC_NUMBER ");
                    sql.AppendLine("        FROM PROVIDERDOCUMENTS D ");
                    sql.AppendLine("        INNER JOIN DOCUMENTTYPES DT ON D.DT_ID = DT.DT_ID AND UPPER(DT.DT_DESC) = 'INEP' ");
                    sql.AppendLine("        WHERE D.PRV_ID = P.PRV_ID AND D.PRVDOC_STATUS = 'A') AS IDINEP, ");
                    sql.AppendLine("(SELECT D.PRVDOC_NUMBER ");
                    sql.AppendLine("        FROM PROVIDERDOCUMENTS D  ");
                    sql.AppendLine("        INNER JOIN DOCUMENTTYPES DT ON D.DT_ID = DT.DT_ID AND UPPER(DT.DT_DESC) = 'CNPJ' ");
                    sql.AppendLine("        WHERE D.PRV_ID = P.PRV_ID AND  ");
                    sql.AppendLine("        D.PRVDOC_STATUS = 'A') AS CNPJ, ");
                    // ESFERA is the provider subtype id, which the join below limits to 1 through
                    // 4.
                    sql.AppendLine("ST.PRVST_ID AS ESFERA ");

                    From.AppendLine("PROVIDERS P ");
                    // Only active links with type code 1 keep a provider in the result.
                    From.AppendLine("INNER JOIN PROVIDERSXPROVIDERTYPES T ON (P.PRV_ID = T.PRV_ID) AND (T.PRVPRVT_STATUS = 'A') AND (T.PRVT_CODE = 1) ");
                    From.AppendLine("INNER JOIN PROVIDERSUBTYPES ST ON (T.PRVST_ID = ST.PRVST_ID) AND (ST.PRVST_ID in (1, 2, 3, 4)) ");

                    // Keeps providers registered at or after the last synchronization. The
                    // DateTime is written as day/month/year hours:minutes:seconds and parsed back
                    // by TO_DATE.
                    sqlWhere.AppendLine("(P.PRV_REGDATE >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS'))");
                    // Drops providers registered under the given user name. A null name is treated
                    // as empty, and single quotes are doubled so a name such as O'Brien stays
                    // inside the literal.
                    sqlWhere.AppendLine(" AND (P.PRV_REGUSER <> '" + (nomeUsuarioNorvorio ?? string.Empty).Replace("'", "''") + "')");

                    READ.Pesquisar(dtResultado, From.ToString(), camposPesq, sql.ToString(), "P.PRV_ID", sqlWhere.ToString(), connectionString);

                    return dtResultado;
                }
            }
            catch (Exception ex)
            {
                // Callers get a plain Exception with only the message. The inner exception is not
                // attached.
                throw new Exception(ex.Message);
            }
        }
        public DsESCLOCAL.ESCLOCALDataTable GetEscLocal(string connectionString, DateTime? dataUltimaSincronizacao, decimal? idUsuarioFerramenta)
        {
            try
            {
                using (DsESCLOCAL.ESCLOCALDataTable dt = new DsESCLOCAL.ESCLOCALDataTable())
                {
                    READ.CamposPesq2 camposPesq = new READ.CamposPesq2(0);
                    StringBuilder sql = new StringBuilder();
                    StringBuilder From = new StringBuilder();
                    StringBuilder sqlWhere = new StringBuilder();

                    sql.AppendLine("L.IDLOCAL, L.IDINTEGRACAO, L.IDINEP, L.ESFERA, L.ORIGEM, L.SITUACAO, ");
                    sql.AppendLine("P.IDPESSOA, P.NOMEPESSOA, P.IDEMPRESA, P.IDUSUARIOREGISTRO, P.ORIGEMCADASTRO, P.OBSERVACAO, ");
                    sql.AppendLine("J.NOMEFANTASIA, J.CNPJ, J.NOMECONTATO, J.DEPARTAMENTOCONTATO, L.ATTDADOSPRXLOGIN, L.HABPRECADASTROALUNO, L.ANOLETIVOVIGENTE ");

                    From.AppendLine("PESSOA P ");
                    From.AppendLine("INNER JOIN PESSOAJURIDICA J ON P.IDPESSOA = J.IDPESSOA ");
                    From.AppendLine("INNER JOIN ESCLOCAL L ON P.IDPESSOA = L.IDPESSOA ");

                    // The always-true term lets each optional filter start with AND. When both
                    // arguments are null, every joined row is returned.
                    sqlWhere.AppendLine("(1 = 1)");
                    if (dataUltimaSincronizacao != null)
                    {
                        sqlWhere.AppendLine(" AND (P.DATAULTIMAALTERACAO >= TO_DATE('" + ((DateTime)dataUltimaSincronizacao).ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS'))");
                    }
                    if (idUsuarioFerramenta != null)
                    {
                        // The IS NULL branch is needed because a NULL last-change user makes the
                        // <> comparison unknown. Without it, those rows would be dropped along
                        // with the ones the given user changed.
                        sqlWhere.AppendLine(" AND ((P.IDUSUARIOULTIMAALTERACAO <> " + idUsuarioFerramenta + ") OR (P.IDUSUARIOULTIMAALTERACAO IS NULL))");
                    }

                    READ.Pesquisar(dt, From.ToString(), camposPesq, sql.ToString(), "P.NOMEPESSOA", sqlWhere.ToString(), connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        public string AtualizarEscLocal(DsESCLOCAL.ESCLOCALRow dr, AcoesPagina acao, OracleConnection cnx, OracleTransaction tran, decimal idEmpresaLogada, decimal idUsuarioLogado, string siglaModulo, string userHostName, string url)
        {
            try
            {
                // The log id is fixed at 1 for every call.
                int idLog = 1;
                Auditoria.AUDITORIA auditoria = new Auditoria.AUDITORIA();
                // Audit parameters are set on the same connection and transaction before the row
                // is written.
                auditoria.SetarParametrosAuditoriaOracle(idEmpresaLogada.ToString(), idUsuarioLogado.ToString(), siglaModulo, userHostName, url, "s", cnx, idLog, tran); 
                // Gravar's string result is returned unchanged, and its first argument is always
                // null here.
                return Utilitarios.Gravar(null, dr, acao, cnx, tran);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
    }
}
