/*
 * Looks up municipality rows, joined with their country's name, and derives single fields from
 * that lookup. GetMunicipio fills six filter slots and passes them, with the table expression,
 * column list and ordering, to Pesquisar, which fills a typed table. The two by-ID methods call
 * GetMunicipio with only the id set and read the first row. Every method rewraps failures in a new
 * Exception that carries only the original message, so callers lose the original exception type.
 */
using System;

using static Utils.Classes.READ;

namespace Sincronizador.Classes.Municipio
{
    public class MUNICIPIO
    {

        public DsMUNICIPIO.MUNICIPIODataTable GetMunicipio(string idMunicipio, string nome, string idPais, string uf, string situacao, string cep, string connectionString)
        {
            try
            {
                using (DsMUNICIPIO.MUNICIPIODataTable dt = new DsMUNICIPIO.MUNICIPIODataTable())
                {
                    // The 6 passed here must match the slots filled below, indexes 0 to 5; adding
                    // a filter means raising this count and filling the new slot.
                    CamposPesq2 pesq = new CamposPesq2(6);

                    // Each slot pairs a qualified column with a parameter name, a field type and a
                    // match mode: ids, state and status use IGUAL, while name and postal code use
                    // CONTEM.
                    pesq.ListaCampos[0].NomeCampo = "M.IDMUNICIPIO";
                    pesq.ListaCampos[0].NomeParametro = "idmunicipio";
                    pesq.ListaCampos[0].TipoCampo = DomTipoCampo.INT;
                    pesq.ListaCampos[0].TipoPesquisa = DomTipoPesq.IGUAL;
                    pesq.ListaCampos[0].ValorPesquisa = idMunicipio;

                    pesq.ListaCampos[1].NomeCampo = "M.NOME";
                    pesq.ListaCampos[1].NomeParametro = "nome";
                    pesq.ListaCampos[1].TipoCampo = DomTipoCampo.VARCHAR;
                    pesq.ListaCampos[1].TipoPesquisa = DomTipoPesq.CONTEM;
                    pesq.ListaCampos[1].ValorPesquisa = nome;

                    pesq.ListaCampos[2].NomeCampo = "M.IDPAIS";
                    pesq.ListaCampos[2].NomeParametro = "idpais";
                    pesq.ListaCampos[2].TipoCampo = DomTipoCampo.INT;
                    pesq.ListaCampos[2].TipoPesquisa = DomTipoPesq.IGUAL;
                    pesq.ListaCampos[2].ValorPesquisa = idPais;
                    
                    pesq.ListaCampos[3].NomeCampo = "M.UF";
                    pesq.ListaCampos[3].NomeParametro = "uf";
                    pesq.ListaCampos[3].TipoCampo = DomTipoCampo.VARCHAR;
                    pesq.ListaCampos[3].TipoPesquisa = DomTipoPesq.IGUAL;
                    pesq.ListaCampos[3].ValorPesquisa = uf;
                    
                    pesq.ListaCampos[4].NomeCampo = "M.SITUACAO";
                    pesq.ListaCampos[4].NomeParametro = "situacao";
                    pesq.ListaCampos[4].TipoCampo = DomTipoCampo.INT;
                    pesq.ListaCampos[4].TipoPesquisa = DomTipoPesq.IGUAL;
                    pesq.ListaCampos[4].ValorPesquisa = situacao;

                    pesq.ListaCampos[5].NomeCampo = "M.CEP";
                    pesq.ListaCampos[5].NomeParametro = "cep";
                    pesq.ListaCampos[5].TipoCampo = DomTipoCampo.VARCHAR;
                    pesq.ListaCampos[5].TipoPesquisa = DomTipoPesq.CONTEM;
                    pesq.ListaCampos[5].ValorPesquisa = cep;

                    // The LEFT JOIN keeps municipalities that have no matching country, and
                    // NOMEPAIS comes back null for them. Rows are ordered by M.NOME.
                    Pesquisar(dt, "MUNICIPIO M LEFT JOIN PAIS P ON M.IDPAIS = P.IDPAIS", pesq, "M.IDMUNICIPIO, M.NOME, M.IDPAIS, M.UF, M.SITUACAO, M.CEP, P.NOME AS NOMEPAIS", "M.NOME", (string)null, connectionString);

                    return dt;
                }
            }
            catch (Exception ex) { throw new Exception(ex.Message); }
        }

        public string GetUFByIDMunicipio(string idMunicipio, string connectionString)
        {
            try
            {
                DsMUNICIPIO.MUNICIPIODataTable DtMunicipio = new DsMUNICIPIO.MUNICIPIODataTable();
                // Only the id criterion is supplied and the other five are null.
                DtMunicipio = GetMunicipio(idMunicipio, null, null, null, null, null, connectionString);
                
                // If no row matches, indexing row 0 throws, and the catch rethrows it as a plain
                // Exception. UF is tested against DBNull first, so a null state returns an empty
                // string.
                if (DtMunicipio[0]["UF"] != DBNull.Value)
                    return DtMunicipio[0].UF.ToString();

                return string.Empty;
            }
            catch (Exception ex) { throw new Exception(ex.Message); }

        }
        
        public string GetIdPaisByIDMunicipio(string idMunicipio, string connectionString)
        {
            try
            {
                DsMUNICIPIO.MUNICIPIODataTable DtMunicipio = new DsMUNICIPIO.MUNICIPIODataTable();
                DtMunicipio = GetMunicipio(idMunicipio, null, null, null, null, null, connectionString);

                // IDPAIS is typed as decimal, so an id of 55 comes back as the string "55".
                decimal idPais = DtMunicipio[0].IDPAIS;

                return idPais.ToString();
            }
            catch (Exception ex) { throw new Exception(ex.Message); }
        }
    }
}
