/*
 * Reads class data from an Oracle database through the shared READ.Pesquisar helper, filling typed
 * tables from the DsESCTURMA dataset. Each method builds the SELECT column list, the FROM clause
 * and optional filters as text, then hands them to the helper with the connection string. Search
 * fields go through a READ.CamposPesq2 list, while the change date and the function argument are
 * written straight into the SQL text. Every method rethrows a failure as a plain Exception that
 * carries only the original message.
 */
using System;
using System.Data.OracleClient;
using System.Text;
using Utils.Classes;

namespace Sincronizador.Classes.EscTurma
{
    public class ESCTURMA
    {

        /// <summary>
        /// Returns the classes whose registration date or last-change date is at or after the given
        /// timestamp.
        /// </summary>
        public DsESCTURMA.ESCTURMADataTable GetTurmaAlterada(string connectionString, DateTime dataUltimaSincronizacao)
        {
            try
            {
                using (DsESCTURMA.ESCTURMADataTable tableConsulta = new DsESCTURMA.ESCTURMADataTable())
                {
                    // A search list of size zero adds no parameterised filters, so the WHERE text
                    // built below is the only filter.
                    READ.CamposPesq2 campos = new READ.CamposPesq2(0);
                    StringBuilder strSelect = new StringBuilder();
                    strSelect.AppendLine("T.IDTURMA, ");
                    strSelect.AppendLine("T.IDLOCAL, ");
                    strSelect.AppendLine("T.IDSERIE, ");
                    strSelect.AppendLine("T.IDMODALIDADE, ");
                    strSelect.AppendLine("T.IDTURNO, ");
                    strSelect.AppendLine("T.CODTURMA, ");
                    strSelect.AppendLine("T.OBSERVACAO, ");
                    strSelect.AppendLine("T.DATAREGISTRO, ");
                    strSelect.AppendLine("T.IDUSUARIOREGISTRO, ");
                    strSelect.AppendLine("T.DATAULTIMAALTERACAO, ");
                    strSelect.AppendLine("T.IDUSUARIOULTIMAALTERACAO ");
                    StringBuilder strFrom = new StringBuilder();
                    strFrom.AppendLine("ESCTURMA T ");
                    StringBuilder strWhere = new StringBuilder();
                    // The two conditions are joined by OR, so a row matches when either date
                    // reaches the cutoff; a row with a null date can still match through the other
                    // one.
                    strWhere.AppendLine("(T.DATAREGISTRO >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS')) OR ");
                    strWhere.AppendLine("(T.DATAULTIMAALTERACAO >= TO_DATE('" + dataUltimaSincronizacao.ToString("dd/MM/yyyy HH:mm:ss") + "','DD/MM/YYYY:HH24:MI:SS'))");
                    READ.Pesquisar(tableConsulta, strFrom.ToString(), campos, strSelect.ToString(), "T.DATAULTIMAALTERACAO", strWhere.ToString(), connectionString);
                    return tableConsulta;
                }
            }
            catch (Exception ex)
            {
                // The new exception keeps the message but not the original exception type or stack
                // trace.
                throw new Exception(ex.Message);
            }
        }


        /// <summary>
        /// Returns the timetable row or rows for one class.
        /// </summary>
        public DsESCTURMA.ESCTURMAHORDataTable GetTurmaHorario(string connectionString, string idTurma)
        {
            try
            {
                using (DsESCTURMA.ESCTURMAHORDataTable tableConsulta = new DsESCTURMA.ESCTURMAHORDataTable())
                {
                    #region Campos pesquisa
                    // This single search field compares ETH.IDTURMA as an integer for an exact
                    // match. The caller's string is its search value.
                    READ.CamposPesq2 campos = new READ.CamposPesq2(1);
                    campos.ListaCampos[0].NomeCampo = "ETH.IDTURMA";
                    campos.ListaCampos[0].NomeParametro = "idturma";
                    campos.ListaCampos[0].TipoCampo = READ.DomTipoCampo.Inteiro;
                    campos.ListaCampos[0].TipoPesquisa = READ.DomTipoPesq.EXATA;
                    campos.ListaCampos[0].ValorPesquisa = idTurma;
                    #endregion
                    StringBuilder strSelect = new StringBuilder();
                    // Selects IDTURMA plus 21 schedule columns: seven day prefixes, each paired
                    // with three period suffixes.
                    strSelect.AppendLine("ETH.IDTURMA, ETH.DOM_MAT, ETH.DOM_VES, ETH.DOM_NOT, ETH.SEG_MAT, ETH.SEG_VES, ETH.SEG_NOT, ETH.TER_MAT, ETH.TER_VES, ETH.TER_NOT, ");
                    strSelect.AppendLine("ETH.QUA_MAT, ETH.QUA_VES, ETH.QUA_NOT, ETH.QUI_MAT, ETH.QUI_VES, ETH.QUI_NOT, ETH.SEX_MAT, ETH.SEX_VES, ETH.SEX_NOT, ETH.SAB_MAT, ETH.SAB_VES, ETH.SAB_NOT ");
                    StringBuilder strFrom = new StringBuilder();
                    strFrom.AppendLine("ESCTURMAHOR ETH ");
                    #region Pesquisa
                    // The null argument adds no extra WHERE text, so the search field above is the
                    // only filter.
                    READ.Pesquisar(tableConsulta, strFrom.ToString(), campos, strSelect.ToString(), "ETH.IDTURMA", null, connectionString);
                    return tableConsulta;
                    #endregion
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Returns the value that the database function GETQTDEPASSAGEMMESTURMA computes for one
        /// class.
        /// </summary>
        public decimal GetQtdePassagemMesByTurma(string connectionString, decimal idTurma)
        {
            try
            {
                using (DsESCTURMA.GETQTDEPASSAGEMMESTURMADataTable tableConsulta = new DsESCTURMA.GETQTDEPASSAGEMMESTURMADataTable())
                {
                    #region Campos pesquisa
                    READ.CamposPesq2 campos = new READ.CamposPesq2(0);

                    #endregion
                    StringBuilder strSelect = new StringBuilder();
                    // The id is written into the call, so an id of 42 yields
                    // "GETQTDEPASSAGEMMESTURMA (42) AS QTDE".
                    strSelect.AppendLine("GETQTDEPASSAGEMMESTURMA (" + idTurma.ToString() + ") AS QTDE ");
                    StringBuilder strFrom = new StringBuilder();
                    // DUAL holds exactly one row, so the query returns a single value.
                    strFrom.AppendLine("DUAL ");
                    #region Pesquisa
                    READ.Pesquisar(tableConsulta, strFrom.ToString(), campos, strSelect.ToString(), null, null, connectionString);
                    // If the table comes back empty, this indexer throws, and the catch below
                    // turns that into a plain Exception.
                    return tableConsulta[0].QTDE;
                    #endregion
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
    }
}
