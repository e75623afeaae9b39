/*
 * Reads student and card records from two table sets and inserts card rows, all through typed
 * tables of DsESCALUNOCARTAO. GetStudents pulls students with active card applications from the
 * PROVIDERS, USERS and card tables when any related timestamp is at or after the last sync moment.
 * GetAlunoCartao pulls people, students and cards from the PESSOA and ESC tables changed since
 * that moment. GetMatricula and GetAlunoCartaoByIDTurma look up enrollments or class members,
 * limited to each location's current academic year. Each read builds select, from and where text
 * and passes it to READ.Pesquisar, and Gravar inserts through the caller's Oracle connection and
 * transaction; the class holds no state.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Text;
using Utils.Classes;
using System.Data;
using System.Web.UI;

namespace Sincronizador.Classes.EscAlunoCartao
{
    /// <summary>
    /// Stateless, so one instance can serve every call; each method opens nothing itself and relies
    /// on the connection string or connection it is given.
    /// </summary>
    public class ESCALUNOCARTAO
    {
        #region GetStudents

        /// <summary>
        /// Returns one row per matching student and card pair for the providers listed in
        /// idProvider, newest USR_REGDATE first; with several cards or several qualifying
        /// applications a student can appear in more than one row.
        /// </summary>
        public DsESCALUNOCARTAO.STUDENTS_CONSULTADataTable GetStudents(string connectionString, string idProvider, DateTime dataUltimaSincronizacao)
        {
            try
            {
                using (DsESCALUNOCARTAO.STUDENTS_CONSULTADataTable dt = new DsESCALUNOCARTAO.STUDENTS_CONSULTADataTable())
                {
                    // A list with zero entries means no bound parameters: every filter for this
                    // query is written directly into whereStatement.
                    READ.CamposPesq2 camposPesquisa = new READ.CamposPesq2(0);

                    StringBuilder selectStatement = new StringBuilder();

                    selectStatement.AppendLine("PRV.PRV_ID AS CODESCOLA, ");
                    selectStatement.AppendLine("PRV.PRV_DESC AS NOMEESCOLA, ");
                    selectStatement.AppendLine("USR.USR_ID AS CODUSUARIO,");
                    selectStatement.AppendLine("USR.USR_NAME AS NOMEUSUARIO,");
                    selectStatement.AppendLine("USR.USR_BIRTHDATE AS DATANASCIMENTO,");
                    selectStatement.AppendLine("USR.CS_ID AS ESTADOCIVIL,");
                    selectStatement.AppendLine("USR.USR_GENDER AS SEXO,");
                    selectStatement.AppendLine("USR.USR_NAMEMOTHER AS NOMEMAE,");
                    selectStatement.AppendLine("USR.USR_NAMEFATHER AS NOMEPAI,");
                    selectStatement.AppendLine("USR.USR_COMMENT AS OBSERVACAO,");
                    selectStatement.AppendLine("CASE WHEN CXU.CRDUSR_STATUS = 'I' THEN 0");
                    selectStatement.AppendLine("     WHEN CXU.CRDUSR_STATUS = 'A' THEN 1");
                    selectStatement.AppendLine("     WHEN CXU.CRDUSR_STATUS = 'H' THEN 2");
                    selectStatement.AppendLine("     WHEN CXU.CRDUSR_STATUS = 'T' THEN 3");
                    selectStatement.AppendLine("     ELSE 0 END AS STATUSCARTAO,");
                    selectStatement.AppendLine("USR.USR_REGDATE AS DATAULTIMAALTERACAO,");
                    selectStatement.AppendLine("USR.USR_RESPONSIBLE AS NOMERESPONSAVEL,");
                    selectStatement.AppendLine("USR.USR_USERDATE AS DATACADASTRO,");
                    selectStatement.AppendLine("USR.SC_ID AS GRAUINSTRUCAO,");
                    // Yields 1 when NAT_ID is 1 or missing and NULL for every other nationality,
                    // so only those two cases carry a birth country into IDPAISNASC.
                    selectStatement.AppendLine("CASE WHEN USR.NAT_ID = 1 OR USR.NAT_ID IS NULL THEN 1 ELSE NULL END AS IDPAISNASC,");
                    // Scalar subquery for the CPF: among the user's active documents whose type
                    // description is exactly CPF, it keeps the one with the highest USRDOC_SEQNBR,
                    // found by the inner MAX; a user with no such document gets NULL.
                    selectStatement.AppendLine("(SELECT UD.USRDOC_NUMBER FROM USERDOCUMENTS UD INNER JOIN DOCUMENTTYPES DT ON UD.DT_ID = DT.DT_ID WHERE UD.USR_ID = USR.USR_ID AND UD.USRDOC_STATUS = 'A' AND DT.DT_DESC = 'CPF' AND ");
                    selectStatement.AppendLine("UD.USRDOC_SEQNBR = (SELECT MAX(X.USRDOC_SEQNBR) FROM USERDOCUMENTS X INNER JOIN DOCUMENTTYPES DTX ON X.DT_ID = DTX.DT_ID WHERE X.USR_ID = USR.USR_ID AND X.USRDOC_STATUS = 'A' AND DTX.DT_DESC = 'CPF')) AS CPF, ");
                    // Same pattern as the CPF subquery, with the document type description RG,
                    // giving the latest active RG number or NULL.
                    selectStatement.AppendLine("(SELECT UD.USRDOC_NUMBER FROM USERDOCUMENTS UD INNER JOIN DOCUMENTTYPES DT ON UD.DT_ID = DT.DT_ID WHERE UD.USR_ID = USR.USR_ID AND UD.USRDOC_STATUS = 'A' AND DT.DT_DESC = 'RG' AND ");
                    selectStatement.AppendLine("UD.USRDOC_SEQNBR = (SELECT MAX(X.USRDOC_SEQNBR) FROM USERDOCUMENTS X INNER JOIN DOCUMENTTYPES DTX ON X.DT_ID = DTX.DT_ID WHERE X.USR_ID = USR.USR_ID AND X.USRDOC_STATUS = 'A' AND DTX.DT_DESC = 'RG')) AS RGNUMERO, ");
                    // Builds the card code from three zero-padded parts joined by dots; for
                    // example ISS_ID 1, CD_ID 3 and CRD_SNR 12345 give 01.03.00012345. LPAD also
                    // truncates to the given width, so an ISS_ID of 123 would keep only 12.
                    selectStatement.AppendLine("LPAD(TO_CHAR(CXU.ISS_ID),2,'0') || '.' || LPAD(TO_CHAR(CXU.CD_ID),2,'0') || '.' || LPAD(TO_CHAR(CXU.CRD_SNR),8,'0') AS CODCARTAO ");

                    StringBuilder fromStatement = new StringBuilder();

                    fromStatement.AppendLine("PROVIDERS PRV ");
                    // Only students with STU_STATUS A join here, so inactive student links never
                    // reach the result even if their timestamps changed.
                    fromStatement.AppendLine("INNER JOIN STUDENTS STU ON PRV.PRV_ID = STU.PRV_ID AND STU.STU_STATUS = 'A' ");
                    fromStatement.AppendLine("INNER JOIN USERS USR ON STU.USR_ID = USR.USR_ID ");
                    // Only card types 3, 6 and 19 are joined; cards of other types are left out of
                    // this sync.
                    fromStatement.AppendLine("INNER JOIN CARDSXUSERS CXU ON CXU.USR_ID = USR.USR_ID AND CXU.CD_ID IN (3,6,19) ");
                    // Requires at least one active application among 900, 901 and 902 on the same
                    // card, matched on all three key columns, which acts as a filter as well as a
                    // join.
                    fromStatement.AppendLine("INNER JOIN CARDSXUSERSXAPPLICATIONS CUA ON  CXU.ISS_ID = CUA.ISS_ID ");
                    fromStatement.AppendLine("                                        AND CXU.CD_ID = CUA.CD_ID ");
                    fromStatement.AppendLine("                                        AND CXU.CRD_SNR = CUA.CRD_SNR ");
                    fromStatement.AppendLine("                                        AND CUA.APP_ID IN (900,901,902) ");
                    fromStatement.AppendLine("                                        AND CUA.CRDUSRAPP_STATUS = 'A' ");

                    StringBuilder whereStatement = new StringBuilder();

                    // The provider list is first reduced by FiltrarListaIds to comma-separated
                    // integers, so only numeric tokens are placed inside the IN list.
                    whereStatement.AppendLine("PRV.PRV_ID IN (" + FiltrarListaIds(idProvider) + ") ");
                    // A row is picked when any one of four timestamps (user, student link, card,
                    // card application) is at or after the last sync, so a change to any of those
                    // tables resends the whole student row. The .NET format day/month/year with
                    // 24-hour time is written to line up with the TO_DATE mask.
                    whereStatement.AppendLine("AND ((USR.USR_REGDATE >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS'))");
                    whereStatement.AppendLine(" OR (STU.STU_REGDATE >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS'))");
                    whereStatement.AppendLine(" OR (CXU.CRDUSR_DATERECORD >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS'))");
                    whereStatement.AppendLine(" OR (CUA.CRDUSRAPP_REGDATE >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS')))");

                    READ.Pesquisar(dt,
                                   fromStatement.ToString(),
                                   camposPesquisa,
                                   selectStatement.ToString(),
                                   "USR.USR_REGDATE DESC",
                                   whereStatement.ToString(),
                                   connectionString);

                    // The filled table is returned to the caller from inside the using block.
                    return dt;
                }
            }
            catch (Exception ex)
            {
                // Callers receive a plain Exception carrying only the original message; the
                // original exception type and stack are not attached. The other methods here
                // handle errors the same way.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Cleans a comma-separated id list: each token is trimmed and kept only if it parses as an
        /// integer under the invariant culture. For example " 1, 2,x, 3" becomes "1,2,3". Null or
        /// empty input returns an empty string, and a list with no numeric tokens also ends up
        /// empty.
        /// </summary>
        private static string FiltrarListaIds(string lista)
        {
            if (string.IsNullOrEmpty(lista))
                return string.Empty;

            // NumberStyles.Integer allows surrounding spaces and a leading sign but no decimal
            // point or thousands separator, so "1.5" or "1,000" are not kept as they stand.
            return string.Join(",", lista.Split(',')
                                         .Select(item => item.Trim())
                                         .Where(item => { decimal valor; return decimal.TryParse(item, NumberStyles.Integer, CultureInfo.InvariantCulture, out valor); }));
        }
        #endregion GetStudents

        #region GetAlunoCartao

        /// <summary>
        /// Returns students and their cards whose person record changed at or after the last sync,
        /// oldest change first, leaving out changes last made under idUsuarioFerramenta.
        /// </summary>
        public DsESCALUNOCARTAO.ESCALUNOCARTAODataTable GetAlunoCartao(string connectionString, DateTime dataUltimaSincronizacao, decimal idUsuarioFerramenta)
        {
            try
            {
                using (DsESCALUNOCARTAO.ESCALUNOCARTAODataTable dt = new DsESCALUNOCARTAO.ESCALUNOCARTAODataTable())
                {
                    READ.CamposPesq2 camposPesquisa = new READ.CamposPesq2(0);

                    StringBuilder selectStatement = new StringBuilder();

                    // The select list is the same as in GetAlunoCartaoByIDTurma, so both methods
                    // fill ESCALUNOCARTAODataTable with matching columns.
                    selectStatement.AppendLine("P.IDPESSOA, ");
                    selectStatement.AppendLine("P.NOMEPESSOA, ");
                    selectStatement.AppendLine("P.IDEMPRESA, ");
                    selectStatement.AppendLine("P.IDUSUARIOREGISTRO, ");
                    selectStatement.AppendLine("P.ORIGEMCADASTRO, ");
                    selectStatement.AppendLine("P.OBSERVACAO, ");
                    selectStatement.AppendLine("PF.DATANASCIMENTO, ");
                    selectStatement.AppendLine("PF.SEXO, ");
                    selectStatement.AppendLine("PF.NOMEMAE, ");
                    selectStatement.AppendLine("PF.NOMEPAI, ");
                    selectStatement.AppendLine("PF.RGNUMERO, ");
                    selectStatement.AppendLine("PF.RGUF, ");
                    selectStatement.AppendLine("PF.RGORGAO, ");
                    selectStatement.AppendLine("PF.CPF, ");
                    selectStatement.AppendLine("PF.IDPAISNASCIMENTO, ");
                    selectStatement.AppendLine("PF.ESTADOCIVIL, ");
                    selectStatement.AppendLine("PF.GRAUINSTRUCAO, ");
                    selectStatement.AppendLine("EA.IDALUNO, ");
                    selectStatement.AppendLine("EAC.IDALUNO, ");
                    selectStatement.AppendLine("EAC.CODCARTAO, ");
                    selectStatement.AppendLine("EAC.IDLOCAL, ");
                    selectStatement.AppendLine("EAC.IDINTEGRACAOUSUARIO, ");
                    selectStatement.AppendLine("EAC.IDINTEGRACAOPROVIDER, ");
                    selectStatement.AppendLine("EAC.SITUACAO ");

                    StringBuilder fromStatement = new StringBuilder();

                    fromStatement.AppendLine("PESSOA P ");
                    fromStatement.AppendLine("INNER JOIN PESSOAFISICA PF ON P.IDPESSOA = PF.IDPESSOA ");
                    fromStatement.AppendLine("INNER JOIN ESCALUNO EA ON P.IDPESSOA = EA.IDPESSOA ");
                    fromStatement.AppendLine("INNER JOIN ESCALUNOCARTAO EAC ON EA.IDALUNO = EAC.IDALUNO ");
                    // Joining enrollments on both student and card code ties each card to its own
                    // enrollments, and through class and location to the location's current
                    // academic year.
                    fromStatement.AppendLine("INNER JOIN ESCMATRICULA EM ON EAC.IDALUNO = EM.IDALUNO AND EAC.CODCARTAO = EM.CODCARTAO ");
                    fromStatement.AppendLine("INNER JOIN ESCTURMA ET ON EM.IDTURMA = ET.IDTURMA ");
                    fromStatement.AppendLine("INNER JOIN ESCLOCAL EL ON ET.IDLOCAL = EL.IDLOCAL ");

                    StringBuilder whereStatement = new StringBuilder();

                    // Keeps only the latest academic year enrolled for this student and card;
                    // combined with the next condition, that year must also be the location's
                    // current one, so a card whose latest enrollment is from an earlier year drops
                    // out.
                    whereStatement.AppendLine("EM.ANOLETIVO IN (SELECT MAX(X.ANOLETIVO) FROM ESCMATRICULA X WHERE X.IDALUNO = EAC.IDALUNO AND X.CODCARTAO = EAC.CODCARTAO) ");
                    whereStatement.AppendLine("AND (EM.ANOLETIVO = EL.ANOLETIVOVIGENTE) ");
                    whereStatement.AppendLine("AND (P.DATAULTIMAALTERACAO >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS')) ");
                    // Rows last changed under the tool's own user id are skipped, while a NULL
                    // last-change user is kept explicitly because a plain <> comparison would drop
                    // NULL rows.
                    whereStatement.AppendLine("AND ((P.IDUSUARIOULTIMAALTERACAO <> " + idUsuarioFerramenta.ToString() + ") OR (P.IDUSUARIOULTIMAALTERACAO IS NULL)) ");

                    READ.Pesquisar(dt,
                                   fromStatement.ToString(),
                                   camposPesquisa,
                                   selectStatement.ToString(),
                                   "P.DATAULTIMAALTERACAO",
                                   whereStatement.ToString(),
                                   connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        #endregion GetAlunoCartao

        #region GetMatricula

        /// <summary>
        /// Returns the enrollments of one student card in the current academic year of the
        /// enrollment's location, ordered by EM.DATAHORAGERACAO, with level, grade and the
        /// location's integration id.
        /// </summary>
        public DsESCALUNOCARTAO.ESCMATRICULADataTable GetMatricula(string connectionString, string idAluno, string codCartao)
        {

            try
            {
                using (DsESCALUNOCARTAO.ESCMATRICULADataTable dt = new DsESCALUNOCARTAO.ESCMATRICULADataTable())
                {
                    // Two bound filters are declared, and both slots 0 and 1 must be filled below
                    // because the list size is fixed by this constructor argument.
                    READ.CamposPesq2 camposPesquisa = new READ.CamposPesq2(2);
                    camposPesquisa.ListaCampos[0].NomeCampo = "EM.IDALUNO";
                    camposPesquisa.ListaCampos[0].NomeParametro = "idaluno";
                    // The student id goes in as a _TinyInt field compared for equality, passing
                    // the string idAluno as the value.
                    camposPesquisa.ListaCampos[0].TipoCampo = READ.DomTipoCampo._TinyInt;
                    camposPesquisa.ListaCampos[0].TipoPesquisa = READ.DomTipoPesq.Igual;
                    camposPesquisa.ListaCampos[0].ValorPesquisa = idAluno;

                    camposPesquisa.ListaCampos[1].NomeCampo = "EM.CODCARTAO";
                    camposPesquisa.ListaCampos[1].NomeParametro = "codcartao";
                    // The card code is bound as a _Varchar equality filter, so it must match the
                    // stored text exactly, dots and leading zeros included.
                    camposPesquisa.ListaCampos[1].TipoCampo = READ.DomTipoCampo._Varchar;
                    camposPesquisa.ListaCampos[1].TipoPesquisa = READ.DomTipoPesq.Igual;
                    camposPesquisa.ListaCampos[1].ValorPesquisa = codCartao;

                    StringBuilder selectStatement = new StringBuilder();

                    selectStatement.AppendLine("EM.IDMATRICULA, ");
                    selectStatement.AppendLine("EM.CODCARTAO, ");
                    selectStatement.AppendLine("EM.CODMATRICULA, ");
                    selectStatement.AppendLine("EM.ANOLETIVO, ");
                    selectStatement.AppendLine("ET.IDTURMA, ");
                    selectStatement.AppendLine("EN.IDNIVEL, ");
                    selectStatement.AppendLine("EN.DESCRICAO AS DESCRICAONIVEL, ");
                    selectStatement.AppendLine("ES.DESCRICAO AS DESCRICAOSERIE, ");
                    selectStatement.AppendLine("EL.IDINTEGRACAO AS IDINTEGRACAOPROVIDER, ");
                    selectStatement.AppendLine("EM.SITUACAO AS SITUACAOMATRICULA ");


                    StringBuilder fromStatement = new StringBuilder();

                    fromStatement.AppendLine("ESCMATRICULA EM ");
                    fromStatement.AppendLine("INNER JOIN ESCTURMA ET ON EM.IDTURMA = ET.IDTURMA ");
                    // Joins class to the location-grade row on all four of location, grade,
                    // modality and shift; a class with no exactly matching ESCLOCALSERIE row
                    // produces no enrollment row.
                    fromStatement.AppendLine("INNER JOIN ESCLOCALSERIE ELS ON ET.IDLOCAL = ELS.IDLOCAL AND ET.IDSERIE = ELS.IDSERIE AND ET.IDMODALIDADE = ELS.IDMODALIDADE AND ET.IDTURNO = ELS.IDTURNO ");
                    fromStatement.AppendLine("INNER JOIN ESCSERIE ES ON ELS.IDSERIE = ES.IDSERIE ");
                    fromStatement.AppendLine("INNER JOIN ESCNIVEL EN ON ES.IDNIVEL = EN.IDNIVEL ");
                    fromStatement.AppendLine("INNER JOIN ESCLOCAL EL ON ELS.IDLOCAL = EL.IDLOCAL ");

                    // The literal where text restricts rows to the location's current academic
                    // year, next to the two bound filters held in camposPesquisa.
                    READ.Pesquisar(dt,
                                   fromStatement.ToString(),
                                   camposPesquisa,
                                   selectStatement.ToString(),
                                   "EM.DATAHORAGERACAO",
                                   "EM.ANOLETIVO = EL.ANOLETIVOVIGENTE",
                                   connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        #endregion GetMatricula

        #region GetAlunoCartaoByIDTurma

        /// <summary>
        /// Returns every student card enrolled in one class during its location's current academic
        /// year, sorted by person name, with the same columns as GetAlunoCartao.
        /// </summary>
        public DsESCALUNOCARTAO.ESCALUNOCARTAODataTable GetAlunoCartaoByIDTurma(string connectionString, decimal idTurma)
        {
            try
            {
                using (DsESCALUNOCARTAO.ESCALUNOCARTAODataTable dt = new DsESCALUNOCARTAO.ESCALUNOCARTAODataTable())
                {
                    READ.CamposPesq2 camposPesquisa = new READ.CamposPesq2(0);

                    StringBuilder selectStatement = new StringBuilder();

                    selectStatement.AppendLine("P.IDPESSOA, ");
                    selectStatement.AppendLine("P.NOMEPESSOA, ");
                    selectStatement.AppendLine("P.IDEMPRESA, ");
                    selectStatement.AppendLine("P.IDUSUARIOREGISTRO, ");
                    selectStatement.AppendLine("P.ORIGEMCADASTRO, ");
                    selectStatement.AppendLine("P.OBSERVACAO, ");
                    selectStatement.AppendLine("PF.DATANASCIMENTO, ");
                    selectStatement.AppendLine("PF.SEXO, ");
                    selectStatement.AppendLine("PF.NOMEMAE, ");
                    selectStatement.AppendLine("PF.NOMEPAI, ");
                    selectStatement.AppendLine("PF.RGNUMERO, ");
                    selectStatement.AppendLine("PF.RGUF, ");
                    selectStatement.AppendLine("PF.RGORGAO, ");
                    selectStatement.AppendLine("PF.CPF, ");
                    selectStatement.AppendLine("PF.IDPAISNASCIMENTO, ");
                    selectStatement.AppendLine("PF.ESTADOCIVIL, ");
                    selectStatement.AppendLine("PF.GRAUINSTRUCAO, ");
                    selectStatement.AppendLine("EA.IDALUNO, ");
                    selectStatement.AppendLine("EAC.IDALUNO, ");
                    selectStatement.AppendLine("EAC.CODCARTAO, ");
                    selectStatement.AppendLine("EAC.IDLOCAL, ");
                    selectStatement.AppendLine("EAC.IDINTEGRACAOUSUARIO, ");
                    selectStatement.AppendLine("EAC.IDINTEGRACAOPROVIDER, ");
                    selectStatement.AppendLine("EAC.SITUACAO ");

                    StringBuilder fromStatement = new StringBuilder();

                    fromStatement.AppendLine("PESSOA P ");
                    fromStatement.AppendLine("INNER JOIN PESSOAFISICA PF ON P.IDPESSOA = PF.IDPESSOA ");
                    fromStatement.AppendLine("INNER JOIN ESCALUNO EA ON P.IDPESSOA = EA.IDPESSOA ");
                    fromStatement.AppendLine("INNER JOIN ESCALUNOCARTAO EAC ON EA.IDALUNO = EAC.IDALUNO ");
                    fromStatement.AppendLine("INNER JOIN ESCMATRICULA EM ON EAC.IDALUNO = EM.IDALUNO AND EAC.CODCARTAO = EM.CODCARTAO ");
                    fromStatement.AppendLine("INNER JOIN ESCTURMA ET ON EM.IDTURMA = ET.IDTURMA ");
                    fromStatement.AppendLine("INNER JOIN ESCLOCAL EL ON ET.IDLOCAL = EL.IDLOCAL ");

                    StringBuilder whereStatement = new StringBuilder();

                    // The year condition ends with AND so that the class id filter on the next
                    // line completes the expression.
                    whereStatement.AppendLine(" (EM.ANOLETIVO = EL.ANOLETIVOVIGENTE) AND ");
                    // The class id is written straight into the text using decimal.ToString, so no
                    // bound parameter is used here.
                    whereStatement.AppendLine(" (ET.IDTURMA = " + idTurma.ToString() + ")");

                    READ.Pesquisar(dt,
                                   fromStatement.ToString(),
                                   camposPesquisa,
                                   selectStatement.ToString(),
                                   "P.NOMEPESSOA",
                                   whereStatement.ToString(),
                                   connectionString);

                    return dt;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        #endregion GetAlunoCartaoByIDTurma

        #region Gravar

        /// <summary>
        /// Inserts one card row inside the caller's transaction and returns the string produced by
        /// Utilitarios.Gravar; commit or rollback is left to the caller.
        /// </summary>
        public string Gravar(DsESCALUNOCARTAO.ESCALUNOCARTAORow dr, System.Data.OracleClient.OracleConnection cnx, System.Data.OracleClient.OracleTransaction tran, decimal idEmpresaLogada, decimal idUsuarioLogado, string siglaModulo, string userHostName, string url)
        {
            try
            {
                // Passed to the audit setup as its count of actions, together with the flag "s".
                int _numeroAcoes = 3;
                Auditoria.AUDITORIA auditoria = new Auditoria.AUDITORIA();
                // Audit parameters are set on the same connection and transaction before the
                // insert, so they must be in place before Utilitarios.Gravar runs.
                auditoria.SetarParametrosAuditoriaOracle(idEmpresaLogada.ToString(), idUsuarioLogado.ToString(), siglaModulo, userHostName, url, "s", cnx, _numeroAcoes, tran);

                // No page control is passed, and AcoesPagina.Incluir marks the write as an insert
                // of dr.
                return Utilitarios.Gravar((Control)null, dr, AcoesPagina.Incluir, cnx, tran);
            }
            catch (Exception ex)
            {
                // The write error is rethrown as a plain Exception with only its message.
                throw new Exception(ex.Message);
            }
        }
        #endregion Gravar
    }
}
