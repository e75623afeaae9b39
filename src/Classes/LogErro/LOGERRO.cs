using System;
using System.Data;
using System.Web.UI;
using Utils.Classes;

namespace Sincronizador.Classes.LogErro
{
    public class LOGERRO
    {
        /// <summary>
        /// Método responsável por inserir o registro de erro na tabela LOG_ERRO.
        /// </summary>
        /// <param name="dataHora">Data e hora em que o erro ocorreu.</param>
        /// <param name="idEmpresa">Identificador da Empresa em que o erro ocorreu.</param>
        /// <param name="idUsuario">Identificador do Usuário que sofreu o erro.</param>
        /// <param name="siglaModulo">Sigla do Módulo</param>
        /// <param name="idFuncionalidade">identificador da página em que o erro foi lançado</param>
        /// <param name="estacaoTrabalho">NomeComputador em que ocorreu o erro</param>
        /// <param name="url">Url da página</param>
        /// <param name="metodo">método utilizado no processamento</param>
        /// <param name="logErro">Mensagem Base do Erro</param>
        /// <param name="detalhe">Mensagem Detalhada do Erro</param>
        /// <param name="cnxStr">Dados do Banco em que o registro será gravado</param>
        public void Inserir(DateTime dataHora, decimal idEmpresa, decimal idUsuario,
            string siglaModulo, decimal idFuncionalidade, string estacaoTrabalho, string url, string metodo, string logErro, string detalhe, string cnxStr)
        {
            try
            {
                DsLOGERRO.LOGERRODataTable dt = new DsLOGERRO.LOGERRODataTable();

                // The leading 0 fills the first column, and the other values are passed by
                // position, so their order must match the table's column order.
                dt.AddLOGERRORow(0, dataHora, idEmpresa, idUsuario,
                    siglaModulo, idFuncionalidade, estacaoTrabalho, url, metodo, logErro, detalhe);


                // Index 0 is always the row added above, because the table is created empty on
                // each call. No page control is passed, since this runs outside a page.
                Utilitarios.Gravar((Control)null, (DataRow)dt[0], AcoesPagina.Incluir, cnxStr);


            }
            catch (Exception ex)
            {
                // Callers get a plain Exception with only the message; the original exception type
                // and stack trace are not passed on.
                throw new Exception(ex.Message);
            }
        }

    }
}
