/*
 * Runs as a Windows service that, on a timer, copies school, student and card records, with their
 * addresses, phones and e-mails, between two Oracle databases reached through
 * connectionStringPRODATA and connectionStringVTMANAGER. OnElapsedTime runs five phases in a fixed
 * order: EscLocal, Aluno/Cartão, Providers, Users and ScheduleRestr. Each phase is gated by a
 * weekday list from app settings and keyed on its own last-sync timestamp, which is kept in the
 * executable's config file. A phase saves the current time as its timestamp before it starts and
 * writes the old value back if it fails. Within a phase, each row and each sub-step runs in its
 * own transaction on one shared connection, and most per-row failures are logged and skipped.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.ServiceProcess;
using System.Timers;
using Utils.Classes;
using System.Data.OracleClient;
using Sincronizador.Classes.Dominio;
using Sincronizador.Classes.LogErro;
using Sincronizador.Classes.EscTurma;
using Sincronizador.Classes.EscLocal;
using Sincronizador.Classes.EscAlunoCartao;
using Sincronizador.Classes.Municipio;
using Sincronizador.Classes.PessoaEndereco;
using Sincronizador.Classes.PessoaTelefone;
using Sincronizador.Classes.PessoaEnderecoEletronico;

namespace Sincronizador
{
    /// <summary>
    /// Hosted through ServiceBase: OnStart creates a System.Timers.Timer, OnElapsedTime does all
    /// the work and OnStop disables the timer and sends a notice through EnviarEmail. Nearly every
    /// setting is a read-only property that parses app settings again on each access. A missing key
    /// makes Settings[...] return null, so the getter throws a NullReferenceException where the
    /// setting is first used, not at startup. A value that will not convert throws a
    /// FormatException at that same point.
    /// </summary>
    public class Sincronizador : ServiceBase
    {
        /// <summary>
        /// Created in OnStart. OnElapsedTime uses it to pause itself around each run, and OnStop
        /// turns it off.
        /// </summary>
        private Timer timer = null;
        /// <summary>
        /// Snapshot of the executable's .config file, loaded once when the service object is
        /// constructed. Every setting property below except connectionStringVTMANAGER reads from
        /// it, so edits to those settings on disk are seen only after the service object is
        /// rebuilt. The sync timestamps are not read from here: OnElapsedTime reads them through a
        /// freshly opened configuration instead.
        /// </summary>
        System.Configuration.Configuration config = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);
        /// <summary>
        /// Holds designer components. Dispose releases it when it has been assigned.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        
        /// <summary>
        /// Last-sync timestamps, one per phase. Each is loaded from config at the start of its
        /// phase in OnElapsedTime and used as the "changed since" bound for that phase's queries.
        /// It is also kept in memory so that it can be written back when work fails. For the Users
        /// timestamp this write-back also happens inside SincronizarUsers and the three Users
        /// contact helpers.
        /// </summary>
        private DateTime dataHoraUltimaSincronizacaoEscLocal;
        private DateTime dataHoraUltimaSincronizacaoProviders;
        private DateTime dataHoraUltimaSincronizacaoEscAlunoCartao;
        private DateTime dataHoraUltimaSincronizacaoUsers;
        private DateTime dataHoraUltimaSincronizacaoScheduleRestr;

        /// <summary>
        /// AutoLog is turned off so ServiceBase does not write its own start and stop entries.
        /// OnStart and OnStop write their own entries to EventLog instead.
        /// </summary>
        public Sincronizador()
        {
            InitializeComponent();
            AutoLog = false;
        }

        /// <summary>
        /// Timer period in milliseconds, because System.Timers.Timer reads Interval in
        /// milliseconds. A value of 60000 starts a run one minute after the timer is re-enabled at
        /// the end of the previous run. The value must parse as an Int32 and be above zero, or
        /// setting Interval in OnStart throws.
        /// </summary>
        private int intervaloExecucao
        {
            get { return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["intervaloExecucao"].Value)); }
        }

        /// <summary>
        /// Read from the config snapshot. The cnxPRODATA database is where rows are read from in
        /// the EscLocal and Aluno/Cartão phases. It is also where rows are written in the
        /// Providers, Users and ScheduleRestr phases.
        /// </summary>
        private string connectionStringPRODATA { get { return config.ConnectionStrings.ConnectionStrings["cnxPRODATA"].ConnectionString; } }
        /// <summary>
        /// Unlike its neighbours, this property reads ConfigurationManager.ConnectionStrings rather
        /// than the config snapshot. It is also the connection string passed to every
        /// LOGERRO.Inserir call in this class.
        /// </summary>
        private string connectionStringVTMANAGER { get { return ConfigurationManager.ConnectionStrings["cnxVTMANAGER"].ConnectionString; } }
        private string connectionStringGLOBUS { get { return config.ConnectionStrings.ConnectionStrings["cnxGLOBUS"].ConnectionString; } }

        /// <summary>
        /// idEmpresa and idUsuario are stamped onto new rows and passed to every save call and
        /// every log entry. Both must parse as Int32.
        /// </summary>
        private int idEmpresa
        {
            get { return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["idEmpresa"].Value)); }
        }
        private int idUsuario
        {
            get { return Convert.ToInt32(Convert.ToString(config.AppSettings.Settings["idUsuario"].Value)); }
        }
        /// <summary>
        /// User name recorded with every write to the connectionStringPRODATA database: updates,
        /// inserts and inactivations. It is upper-cased here, so a setting of "svc" is written as
        /// "SVC".
        /// </summary>
        private string nomeUsuarioProdata { get { return Convert.ToString(config.AppSettings.Settings["nomeUsuarioProdata"].Value).ToUpper(); } }

        /// <summary>
        /// Semicolon-separated day numbers on the 1 (Sunday) to 7 (Saturday) scale that GetDiaAtual
        /// produces. For example, "2;4;6" means Monday, Wednesday and Friday.
        /// PodeSincronizarEscLocal parses this value, and the other diasSemana... properties use
        /// the same format.
        /// </summary>
        private string diasSemanaSincronizacaoEscLocal
        {
            get { return Convert.ToString(config.AppSettings.Settings["diasSemanaSincronizacaoEscLocal"].Value); }
        }
        private string diasSemanaSincronizacaoProviders
        {
            get { return Convert.ToString(config.AppSettings.Settings["diasSemanaSincronizacaoProviders"].Value); }
        }

        /// <summary>
        /// Document-type ids written into the document tables. CNPJ and INEP are used for schools
        /// in SincronizarProviders, and CPF and RG for students in SincronizarUsers. Each id is
        /// also the type argument of the matching InativaDocByProviderAndTipo call that runs before
        /// the insert.
        /// </summary>
        private decimal idTipoDocCNPJ { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoDocCNPJ"].Value); } }
        private decimal idTipoDocINEP { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoDocINEP"].Value); } }
        private decimal idTipoDocCPF { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoDocCPF"].Value); } }
        private decimal idTipoDocRG { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoDocRG"].Value); } }

        private decimal idTipoEnderecoComercialProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoEnderecoComercialProdata"].Value); } }
        private decimal idTipoEnderecoResidencialProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoEnderecoResidencialProdata"].Value); } }
        private decimal idTipoEnderecoParticularProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoEnderecoParticularProdata"].Value); } }

        private decimal idTipoTelefoneResidencialProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoTelefoneResidencialProdata"].Value); } }
        private decimal idTipoTelefoneComercialProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoTelefoneComercialProdata"].Value); } }
        private decimal idTipoTelefoneCelularProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoTelefoneCelularProdata"].Value); } }
        private decimal idTipoTelefoneFaxProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoTelefoneFaxProdata"].Value); } }

        private decimal idTipoEmailParticularProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoEmailParticularProdata"].Value); } }
        /// <summary>
        /// Type id given to every e-mail written by SincronizarProvidersEmail and
        /// SincronizarUsersEmail, whatever type the stored e-mail has.
        /// </summary>
        private decimal idTipoEmailTrabalhoProdata { get { return Convert.ToDecimal(config.AppSettings.Settings["idTipoEmailTrabalhoProdata"].Value); } }

        private string diasSemanaSincronizacaoEscAlunoCartao
        {
            get { return Convert.ToString(config.AppSettings.Settings["diasSemanaSincronizacaoEscAlunoCartao"].Value); }
        }

        private string diasSemanaSincronizacaoUsers
        {
            get { return Convert.ToString(config.AppSettings.Settings["diasSemanaSincronizacaoUsers"].Value); }
        }

        /// <summary>
        /// These ids go through Convert.ToInt16 before being widened to int, so each config value
        /// must lie between -32768 and 32767, or the getter throws OverflowException.
        /// idAppRestricaoHorario keys every schedule-rule and daily-credit row. The design ids are
        /// compared with the two characters at index 3 of CODCARTAO in SincronizarUsers.
        /// </summary>
        private int idAppRestricaoHorario { get { return Convert.ToInt16(config.AppSettings.Settings["idAppRestricaoHorario"].Value); } }
        private int idAppEscolar100Gratuito { get { return Convert.ToInt16(config.AppSettings.Settings["idAppEscolar100Gratuito"].Value); } }
        private int idDesign100Gratuito { get { return Convert.ToInt16(config.AppSettings.Settings["idDesign100Gratuito"].Value); } }
        private int idAppEscolar50Gratuito { get { return Convert.ToInt16(config.AppSettings.Settings["idAppEscolar50Gratuito"].Value); } }
        private int idAppEscolar50GratuitoSA { get { return Convert.ToInt16(config.AppSettings.Settings["idAppEscolar50GratuitoSA"].Value); } }
        private int idDesign50Gratuito { get { return Convert.ToInt16(config.AppSettings.Settings["idDesign50Gratuito"].Value); } }
        private int idDesign50GratuitoSA { get { return Convert.ToInt16(config.AppSettings.Settings["idDesign50GratuitoSA"].Value); } }
        /// <summary>
        /// Per-trip fares for the two half-fare card designs. SincronizarUsers multiplies a class's
        /// monthly trip count by one of them, and the quota tables below derive VALOR from them.
        /// </summary>
        private decimal valorTarifa50Gratuito { get { return Convert.ToDecimal(config.AppSettings.Settings["valorTarifa50Gratuito"].Value); } }
        private decimal valorTarifa50GratuitoSA { get { return Convert.ToDecimal(config.AppSettings.Settings["valorTarifa50GratuitoSA"].Value); } }
        /// <summary>
        /// Builds the half-fare recharge-quota table from a setting of "id;qty" pairs separated by
        /// "|", and rebuilds it on every access. For example, "1;30|2;60" with
        /// valorTarifa50Gratuito = 2.50 gives the rows (IDCOTA 1, QTDE 30, VALOR 75) and (IDCOTA 2,
        /// QTDE 60, VALOR 150). SincronizarUsers picks the cheapest row whose VALOR covers a month
        /// of trips, and otherwise the row with QTDE = 60.
        /// </summary>
        private DataTable tabelaCotaRecarga50Gratuito
        {
            get
            {
                DataTable tab = new DataTable();
                string aux = Convert.ToString(config.AppSettings.Settings["tabelaCotaRecarga50Gratuito"].Value);

                // An empty setting returns a table with no columns and no rows. The columns are
                // added only when there is text to parse.
                if (!string.IsNullOrEmpty(aux))
                {
                    string[] tuplas = aux.Split('|');

                    tab.Columns.Add("IDCOTA", typeof(decimal));
                    tab.Columns.Add("QTDE", typeof(decimal));
                    tab.Columns.Add("VALOR", typeof(decimal));

                    foreach (string tupla in tuplas)
                    {
                        DataRow linha = tab.NewRow();

                        // Each tuple needs at least two ";"-separated decimals, and extra fields
                        // are ignored. A tuple with one field throws IndexOutOfRangeException. A
                        // trailing "|" leaves an empty tuple, which fails in Convert.ToDecimal.
                        linha["IDCOTA"] = Convert.ToDecimal(tupla.Split(';')[0]);
                        linha["QTDE"] = Convert.ToDecimal(tupla.Split(';')[1]);
                        // VALOR is the price of the whole quota: QTDE times the per-trip fare,
                        // which is read from config again for each row.
                        linha["VALOR"] = Convert.ToDecimal(linha["QTDE"]) * valorTarifa50Gratuito;

                        tab.Rows.Add(linha);
                    }
                }

                return tab;
            }
        }
        /// <summary>
        /// Same parsing as tabelaCotaRecarga50Gratuito, but it reads tabelaCotaRecarga50GratuitoSA
        /// and prices rows with valorTarifa50GratuitoSA. It is used for cards whose design matches
        /// idDesign50GratuitoSA.
        /// </summary>
        private DataTable tabelaCotaRecarga50GratuitoSA
        {
            get
            {
                DataTable tab = new DataTable();
                string aux = Convert.ToString(config.AppSettings.Settings["tabelaCotaRecarga50GratuitoSA"].Value);

                if (!string.IsNullOrEmpty(aux))
                {
                    string[] tuplas = aux.Split('|');

                    tab.Columns.Add("IDCOTA", typeof(decimal));
                    tab.Columns.Add("QTDE", typeof(decimal));
                    tab.Columns.Add("VALOR", typeof(decimal));

                    foreach (string tupla in tuplas)
                    {
                        DataRow linha = tab.NewRow();

                        linha["IDCOTA"] = Convert.ToDecimal(tupla.Split(';')[0]);
                        linha["QTDE"] = Convert.ToDecimal(tupla.Split(';')[1]);
                        linha["VALOR"] = Convert.ToDecimal(linha["QTDE"]) * valorTarifa50GratuitoSA;

                        tab.Rows.Add(linha);
                    }
                }

                return tab;
            }
        }

        private string diasSemanaSincronizacaoScheduleRestr
        {
            get { return Convert.ToString(config.AppSettings.Settings["diasSemanaSincronizacaoScheduleRestr"].Value); }
        }

        /// <summary>
        /// Parsed with Convert.ToBoolean, so only "True" or "False" in any letter case is accepted;
        /// surrounding spaces are allowed. Any other text throws inside EnviarEmail, where the
        /// exception is caught and logged.
        /// </summary>
        private Boolean enviaEmailCliente { get { return Convert.ToBoolean(Convert.ToString(config.AppSettings.Settings["enviaEmailCliente"].Value)); } }
        private string loginEmail { get { return Convert.ToString(config.AppSettings.Settings["loginEmail"].Value); } }
        /// <summary>
        /// SMTP login, password and host handed to EmailHelper in EnviarEmail. loginEmail is also
        /// used as the sender address.
        /// </summary>
        private string senhaEmail { get { return Convert.ToString(config.AppSettings.Settings["senhaEmail"].Value); } }
        private string emailSMTP { get { return Convert.ToString(config.AppSettings.Settings["emailSMTP"].Value); } }
        private string destinatario { get { return Convert.ToString(config.AppSettings.Settings["destinatario"].Value); } }
        private string nomeRemetente { get { return Convert.ToString(config.AppSettings.Settings["nomeRemetente"].Value); } }
        private string assunto { get { return Convert.ToString(config.AppSettings.Settings["assunto"].Value); } }
        private string destinatarioErro { get { return Convert.ToString(config.AppSettings.Settings["destinatarioErro"].Value); } }
        private string nomeRemetenteErro { get { return Convert.ToString(config.AppSettings.Settings["nomeRemetenteErro"].Value); } }
        private string assuntoErro { get { return Convert.ToString(config.AppSettings.Settings["assuntoErro"].Value); } }

        /// <summary>
        /// Creates and starts the timer, so the first run happens one interval after start rather
        /// than immediately. Any exception here, such as an unparsable intervaloExecucao, is
        /// written to the event log and not rethrown, so starting the service does not fail. If the
        /// exception comes before Enabled is set, no run is ever scheduled.
        /// </summary>
        protected override void OnStart(string[] args)
        {
            try
            {
                timer = new System.Timers.Timer();
                timer.Interval = intervaloExecucao;

                base.OnStart(args);

                // Elapsed is raised on a thread-pool thread, so OnElapsedTime runs away from the
                // service control thread.
                timer.Elapsed += new ElapsedEventHandler(OnElapsedTime);
                timer.Enabled = true;

                EventLog.WriteEntry("O serviço " + ServiceName + " foi iniciado.", EventLogEntryType.Information);
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " Erro Original: " + ex.Message + " " + ex.StackTrace, EventLogEntryType.Error);
            }
        }
        /// <summary>
        /// Disables the timer, logs the stop and sends a notice via EnviarEmail with erro = true.
        /// EnviarEmail catches its own failures, so a mail problem does not block the stop.
        /// </summary>
        protected override void OnStop()
        {
            try
            {
                base.OnStop();
                timer.Enabled = false;

                EventLog.WriteEntry("O serviço " + ServiceName + " foi parado.", EventLogEntryType.Information);
                // With erro = true, EnviarEmail uses the error sender name, the error subject, and
                // a body made of the current time plus this text. The recipient still depends on
                // enviaEmailCliente.
                EnviarEmail(true, "O serviço " + ServiceName + " foi parado.");
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " Erro Original: " + ex.Message + " " + ex.StackTrace, EventLogEntryType.Error);
            }
        }

        /// <summary>
        /// Runs one full sync pass on the timer thread. The phases run in the order EscLocal,
        /// Aluno/Cartão, Providers, Users, ScheduleRestr. Each phase has its own try/catch, so a
        /// failure in one is logged and the later phases still run. The order matters: Aluno/Cartão
        /// reloads the school list after EscLocal may have added to it, and ScheduleRestr reruns
        /// SincronizarUsers for classes changed since its own timestamp.
        /// </summary>
        public void OnElapsedTime(object source, ElapsedEventArgs e)
        {
            // The timer is stopped while a run is in progress so runs never overlap, however long
            // the run takes. It is restarted in the finally block, even when a run throws.
            timer.Enabled = false;
            try
            {
                // A freshly opened configuration rather than the config snapshot, so this read
                // sees the timestamps that the SetDataUltima... methods saved earlier in this run
                // or in earlier runs.
                System.Configuration.Configuration cfg = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);

                //ESCOLAS
                dataHoraUltimaSincronizacaoEscLocal = Convert.ToDateTime(Convert.ToString(cfg.AppSettings.Settings["dataHoraUltimaSincronizacaoEscLocal"].Value));
                // The timestamp just loaded is parsed with the current culture, the same culture
                // Convert.ToString used when it was saved. It stays in the field as the lower
                // bound for GetProvider and as the value to restore if the phase fails.
                try
                {
                    // PodeSincronizarEscLocal returns false on days not listed and on an
                    // unparsable list. In that case the phase is skipped and its timestamp is left
                    // untouched.
                    if (PodeSincronizarEscLocal())
                    {
                        EventLog.WriteEntry("O Serviço " + ServiceName + " [EscLocal] começou a ser executado ", EventLogEntryType.Information);
                        // The new timestamp is saved before any work, so the next window starts at
                        // this run's start, and rows changed during the run fall into the next
                        // window as well. The catch below writes the old value back if the phase
                        // throws.
                        SetDataUltimaSincronizacaoEscLocal(DateTime.Now);

                        ESCLOCAL escLocal = new ESCLOCAL();
                        DsESCLOCAL.PROVIDERS_CONSULTADataTable dtProviders = new DsESCLOCAL.PROVIDERS_CONSULTADataTable();
                        // School records changed since the previous EscLocal run, read through
                        // connectionStringPRODATA, with nomeUsuarioProdata also passed to the
                        // query.
                        dtProviders = escLocal.GetProvider(connectionStringPRODATA, dataHoraUltimaSincronizacaoEscLocal, nomeUsuarioProdata);

                        DsESCLOCAL.ESCLOCALDataTable dtLocal = new DsESCLOCAL.ESCLOCALDataTable();
                        // School table read through connectionStringVTMANAGER with both filters
                        // null. SincronizarEscLocal looks up each incoming record here by
                        // IDINTEGRACAO and adds new schools to it.
                        dtLocal = escLocal.GetEscLocal(connectionStringVTMANAGER, null, null);

                        // One connection serves every row of the phase. Each helper begins and
                        // ends its own transaction on it, so a failure rolls back only that row's
                        // step.
                        OracleConnection cnx = new OracleConnection(connectionStringVTMANAGER);
                        cnx.Open();

                        foreach (DsESCLOCAL.PROVIDERS_CONSULTARow linhaProvider in dtProviders.Rows)
                        { 
                            //SINCRONIZAR ESCLOCAL
                            string retorno = string.Empty;
                            // A false return means the school record was rolled back and logged,
                            // and the address, phone and e-mail steps are then skipped for this
                            // school.
                            if (SincronizarEscLocal(linhaProvider, dtLocal, cnx, escLocal, ref retorno))
                            {
                                // retorno is "IDLOCAL;IDPESSOA", so "12;345" gives idLocal 12 and
                                // idPessoa 345. decimal.Parse throws on an empty or non-numeric
                                // part, which ends the phase through the outer catch. Of the three
                                // follow-up steps only the address step rethrows, so an unknown
                                // municipality also ends the phase, while phone and e-mail
                                // failures are only logged.
                                string[] retPessoaLocal = retorno.Split(';');
                                decimal idLocal = decimal.Parse(retPessoaLocal[0]);
                                decimal idPessoa = decimal.Parse(retPessoaLocal[1]);

                                //SINCRONIZAR ENDEREÇO ESCLOCAL
                                SincronizarEscLocalEndereco(linhaProvider, cnx, idPessoa, idLocal);

                                //SINCRONIZAR TELEFONE ESCLOCAL
                                SincronizarEscLocalTelefone(linhaProvider, cnx, idPessoa, idLocal);

                                //SINCRONIZAR EMAIL ESCLOCAL
                                SincronizarEscLocalMail(linhaProvider, cnx, idPessoa, idLocal);
                            }

                        }

                        string auxLog = "Sincronização de EscLocal Realizada com Sucesso as " + DateTime.Now.ToString();
                        LOGERRO l = new LOGERRO();
                        // Written only after every provider row has been visited. The value 1
                        // passed as the fifth Inserir argument is the same one every EscLocal log
                        // entry in this class passes.
                        l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 1, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "Final da Sincronização", auxLog, "", connectionStringVTMANAGER);

                        cnx.Close();
                    }
                }
                catch (Exception ex)
                {
                    // Restores the timestamp loaded at the top of the phase so the same window is
                    // processed again next run. If the failure happened before the new timestamp
                    // was saved, this rewrites the unchanged value.
                    SetDataUltimaSincronizacaoEscLocal(dataHoraUltimaSincronizacaoEscLocal);

                    EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " [EscLocal] Erro Original: " + ex.Message, EventLogEntryType.Error);
                    LOGERRO l = new LOGERRO();
                    l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 1, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "OnElapsedTime [EscLocal]", ex.Message, "", connectionStringVTMANAGER);
                }

                //ALUNO/CARTÃO
                dataHoraUltimaSincronizacaoEscAlunoCartao = Convert.ToDateTime(Convert.ToString(cfg.AppSettings.Settings["dataHoraUltimaSincronizacaoEscAlunoCartao"].Value));
                // For each stored school, fetches the students and cards changed since the last
                // Aluno/Cartão run from the connectionStringPRODATA database. It then writes them,
                // with their addresses, phones and e-mails, through a connectionStringVTMANAGER
                // connection.
                try
                {
                    if (PodeSincronizarEscAlunoCartao())
                    {
                        EventLog.WriteEntry("O Serviço " + ServiceName + " [Aluno/Cartão] começou a ser executado ", EventLogEntryType.Information);
                        SetDataUltimaSincronizacaoEscAlunoCartao(DateTime.Now);

                        ESCLOCAL escLocal = new ESCLOCAL();
                        ESCALUNOCARTAO escAlunoCartao = new ESCALUNOCARTAO();

                        DsESCLOCAL.ESCLOCALDataTable dtLocal = new DsESCLOCAL.ESCLOCALDataTable();
                        // Reloaded here rather than reused from the EscLocal phase, so schools
                        // inserted earlier in this same run are included.
                        dtLocal = escLocal.GetEscLocal(connectionStringVTMANAGER, null, null);

                        OracleConnection cnx = new OracleConnection(connectionStringVTMANAGER);
                        cnx.Open();

                        foreach (DsESCLOCAL.ESCLOCALRow linhaLocal in dtLocal.Rows)
                        { 
                            //SINCRONIZAR ALUNOS/CARTÃO
                            DsESCALUNOCARTAO.STUDENTS_CONSULTADataTable dtStudents = new DsESCALUNOCARTAO.STUDENTS_CONSULTADataTable();

                            try
                            {
                                // Students for one school, matched by its IDINTEGRACAO and changed
                                // since the Aluno/Cartão timestamp.
                                dtStudents = escAlunoCartao.GetStudents(connectionStringPRODATA, linhaLocal.IDINTEGRACAO, dataHoraUltimaSincronizacaoEscAlunoCartao);
                            }
                            catch (Exception exx)
                            {
                                // A failed query for one school restores the phase timestamp, logs
                                // the school id and moves on. dtStudents stays the empty table
                                // created above, so the loop below does nothing for this school.
                                // The timestamp stays restored even if later schools succeed, so
                                // the whole window is read again next run.
                                SetDataUltimaSincronizacaoEscAlunoCartao(dataHoraUltimaSincronizacaoEscAlunoCartao);
                                EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " [Aluno Cartão] Erro Original: " + exx.Message, EventLogEntryType.Error);
                                string aux = "Provider: " + linhaLocal.IDINTEGRACAO;
                                LOGERRO ll = new LOGERRO();
                                ll.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 3, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "OnElapsedTime [Aluno/Cartão]", exx.Message, aux, connectionStringVTMANAGER);
                            }

                            foreach (DsESCALUNOCARTAO.STUDENTS_CONSULTARow linhaStudents in dtStudents.Rows)
                            {
                                /* INICIO SINCRONIZAR ALUNO */
                                string retorno = string.Empty;
                                // On success, the first ";"-separated field of retorno is the
                                // person id used by the three contact steps. A failure has already
                                // been rolled back and logged by SincronizarEscAlunoCartao.
                                if (SincronizarEscAlunoCartao(linhaStudents, cnx, escAlunoCartao, ref retorno))
                                {
                                    string[] retorna = retorno.Split(';');
                                    decimal idPessoa = decimal.Parse(retorna[0]);

                                    /* INÍCIO SINCRONIZAR ENDEREÇO */
                                    SincronizarEnderecoUsuario(linhaStudents, cnx, idPessoa);
                                    /* FIM SINCRONIZAR ENDEREÇO */

                                    /* INÍCIO SINCRONIZAR TELEFONE PESSOA */
                                    SincronizarTelefoneUsuario(linhaStudents, cnx, idPessoa);
                                    /* FIM SINCRONIZAR TELEFONE PESSOA */

                                    /* INÍCIO SINCRONIZAR E-MAIL PESSOA */
                                    SincronizarMailUsuario(linhaStudents, cnx, idPessoa);
                                    /* FIM SINCRONIZAR E-MAIL PESSOA */
                                }
                                /* FIM SINCRONIZAR ALUNO */
                            }
                        }

                        // Reached only when every school and student row has been visited without
                        // an exception escaping. Per-row failures logged inside the helpers do not
                        // prevent this success entry.
                        string auxLog = "Sincronização de Alunos Realizada com Sucesso as " + DateTime.Now.ToString();
                        LOGERRO l = new LOGERRO();
                        l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 3, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "Final da Sincronização", auxLog, "", connectionStringVTMANAGER);

                        cnx.Close();
                    }
                }
                catch (Exception ex)
                {
                    SetDataUltimaSincronizacaoEscAlunoCartao(dataHoraUltimaSincronizacaoEscAlunoCartao);

                    EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " [Aluno Cartão] Erro Original: " + ex.Message, EventLogEntryType.Error);
                    LOGERRO l = new LOGERRO();
                    l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 3, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "OnElapsedTime [Aluno/Cartão]", ex.Message, "", connectionStringVTMANAGER);
                }

                //PROVIDERS
                dataHoraUltimaSincronizacaoProviders = Convert.ToDateTime(Convert.ToString(cfg.AppSettings.Settings["dataHoraUltimaSincronizacaoProviders"].Value));
                // Pushes schools changed on the connectionStringVTMANAGER side since the last
                // Providers run back to the connectionStringPRODATA database. For each school it
                // writes the record and documents, then addresses, phones and e-mails, each step
                // in its own transaction.
                try
                {
                    if (PodeSincronizarProviders())
                    {
                        EventLog.WriteEntry("O Serviço " + ServiceName + " [Providers] começou a ser executado ", EventLogEntryType.Information);
                        SetDataUltimaSincronizacaoProviders(DateTime.Now);

                        ESCLOCAL escLocal = new ESCLOCAL();
                        PESSOAENDERECO pessoaEndereco = new PESSOAENDERECO();
                        PESSOATELEFONE pessoaTelefone = new PESSOATELEFONE();
                        PESSOAENDERECOELETRONICO pessoaEnderecoEletronico = new PESSOAENDERECOELETRONICO();
                    
                        DsESCLOCAL.ESCLOCALDataTable dtLocal = new DsESCLOCAL.ESCLOCALDataTable();
                        // Unlike the earlier phases, this school list is filtered by this phase's
                        // timestamp, with idUsuario also passed to the query.
                        dtLocal = escLocal.GetEscLocal(connectionStringVTMANAGER, dataHoraUltimaSincronizacaoProviders, idUsuario);

                        // This connection targets connectionStringPRODATA because every write in
                        // this phase goes there. The helpers read the stored addresses, phones and
                        // e-mails separately through connectionStringVTMANAGER.
                        OracleConnection cnx = new OracleConnection(connectionStringPRODATA);
                        cnx.Open();

                        // The four helpers catch and log their own errors, so a failing step for
                        // one school stops neither the other steps nor the other schools. Each
                        // helper reads its data by the row's IDPESSOA or IDINTEGRACAO.
                        foreach (DsESCLOCAL.ESCLOCALRow linhaLocal in dtLocal.Rows)
                        { 
                            //SINCRONIZAR PROVIDERS
                            SincronizarProviders(linhaLocal, cnx, escLocal);

                            //SINCRONIZAR ENDEREÇO PROVIDERS
                            SincronizarProvidersEndereco(linhaLocal, cnx, pessoaEndereco);

                            //SINCRONIZAR TELEFONE PROVIDERS
                            SincronizarProvidersTelefone(linhaLocal, cnx, pessoaTelefone);

                            //SINCRONIZAR EMAIL PROVIDERS
                            SincronizarProvidersEmail(linhaLocal, cnx, pessoaEnderecoEletronico);

                        }
                        string auxLog = "Sincronização de Providers Realizada com Sucesso as " + DateTime.Now.ToString();
                        LOGERRO l = new LOGERRO();
                        l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 2, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "Final da Sincronização", auxLog, "", connectionStringVTMANAGER);

                        cnx.Close();
                    }
                }
                catch (Exception ex)
                {
                    // Restores the Providers timestamp so the same window is retried next run.
                    SetDataUltimaSincronizacaoProviders(dataHoraUltimaSincronizacaoProviders);

                    EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " [Providers] Erro Original: " + ex.Message, EventLogEntryType.Error);
                    LOGERRO l = new LOGERRO();
                    l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 2, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "OnElapsedTime [EscLocal]", ex.Message, "", connectionStringVTMANAGER);
                }

                //USERS
                dataHoraUltimaSincronizacaoUsers = Convert.ToDateTime(Convert.ToString(cfg.AppSettings.Settings["dataHoraUltimaSincronizacaoUsers"].Value));
                // Pushes student and card records changed on the connectionStringVTMANAGER side
                // since the last Users run to the connectionStringPRODATA database.
                // SincronizarUsers writes user data, documents, enrollment and card rules, and
                // three further helpers write addresses, phones and e-mails.
                try
                {
                    if (PodeSincronizarUsers())
                    {
                        EventLog.WriteEntry("O Serviço " + ServiceName + " [Users] começou a ser executado ", EventLogEntryType.Information);
                        SetDataUltimaSincronizacaoUsers(DateTime.Now);

                        ESCALUNOCARTAO escAlunoCartao = new ESCALUNOCARTAO();
                        PESSOAENDERECO pessoaEndereco = new PESSOAENDERECO();
                        PESSOATELEFONE pessoaTelefone = new PESSOATELEFONE();
                        PESSOAENDERECOELETRONICO pessoaEnderecoEletronico = new PESSOAENDERECOELETRONICO();

                        DsESCALUNOCARTAO.ESCALUNOCARTAODataTable dtAlunoCartao = new DsESCALUNOCARTAO.ESCALUNOCARTAODataTable();
                        // Student and card rows changed since the Users timestamp, with idUsuario
                        // also passed to the query.
                        dtAlunoCartao = escAlunoCartao.GetAlunoCartao(connectionStringVTMANAGER, dataHoraUltimaSincronizacaoUsers, idUsuario);

                        OracleConnection cnx = new OracleConnection(connectionStringPRODATA);
                        cnx.Open();

                        // The four steps run in separate transactions. SincronizarUsers and the
                        // three contact helpers each write back the loaded Users timestamp when
                        // they fail, so one bad row makes the whole window run again next time.
                        // The remaining rows of this pass are still processed.
                        foreach (DsESCALUNOCARTAO.ESCALUNOCARTAORow linhaAlunoCartao in dtAlunoCartao.Rows)
                        {
                            SincronizarUsers(linhaAlunoCartao, cnx, escAlunoCartao);
                            SincronizarUsersEndereco(linhaAlunoCartao, cnx, pessoaEndereco);
                            SincronizarUsersTelefone(linhaAlunoCartao, cnx, pessoaTelefone);
                            SincronizarUsersEmail(linhaAlunoCartao, cnx, pessoaEnderecoEletronico);
                        }
                    
                        string auxLog = "Sincronização de Users Realizada com Sucesso as " + DateTime.Now.ToString();
                        LOGERRO l = new LOGERRO();
                        l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "Final da Sincronização", auxLog, "", connectionStringVTMANAGER);

                        cnx.Close();
                    }
                }
                catch (Exception ex)
                {
                    SetDataUltimaSincronizacaoUsers(dataHoraUltimaSincronizacaoUsers);

                    EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " [Users] Erro Original: " + ex.Message, EventLogEntryType.Error);
                    LOGERRO l = new LOGERRO();
                    l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "OnElapsedTime [Users]", ex.Message, "", connectionStringVTMANAGER);
                }

                //SCHEDULE RESTR
                dataHoraUltimaSincronizacaoScheduleRestr = Convert.ToDateTime(Convert.ToString(cfg.AppSettings.Settings["dataHoraUltimaSincronizacaoScheduleRestr"].Value));
                // Reruns SincronizarUsers for every student in each class changed since the last
                // ScheduleRestr run, so a class's schedule reaches every card in it. Only
                // SincronizarUsers runs here; the address, phone and e-mail steps do not.
                try
                {
                    if (PodeSincronizarScheduleRestr())
                    {
                        EventLog.WriteEntry("O Serviço " + ServiceName + " [EscLocal] começou a ser executado ", EventLogEntryType.Information);
                        SetDataUltimaSincronizacaoScheduleRestr(DateTime.Now);

                        ESCTURMA escTurma = new ESCTURMA();
                        ESCALUNOCARTAO escAlunoCartao = new ESCALUNOCARTAO();

                        DsESCTURMA.ESCTURMADataTable dtTurma = new DsESCTURMA.ESCTURMADataTable();
                        // Classes changed since the ScheduleRestr timestamp, read through
                        // connectionStringVTMANAGER.
                        dtTurma = escTurma.GetTurmaAlterada(connectionStringVTMANAGER, dataHoraUltimaSincronizacaoScheduleRestr);

                        DsESCALUNOCARTAO.ESCALUNOCARTAODataTable dtAlunoCartao = new DsESCALUNOCARTAO.ESCALUNOCARTAODataTable();
                        OracleConnection cnx = new OracleConnection(connectionStringPRODATA);
                        cnx.Open();
                    
                        foreach (DsESCTURMA.ESCTURMARow linhaTurma in dtTurma.Rows)
                        {
                            // Reassigned for each class, so the rows of the previous class are
                            // replaced.
                            dtAlunoCartao = escAlunoCartao.GetAlunoCartaoByIDTurma(connectionStringVTMANAGER, linhaTurma.IDTURMA);
                            foreach (DsESCALUNOCARTAO.ESCALUNOCARTAORow linhaAlunoCartao in dtAlunoCartao.Rows)
                            {
                                // When it fails, SincronizarUsers writes back
                                // dataHoraUltimaSincronizacaoUsers, which by this point holds the
                                // value the Users phase loaded earlier in this pass.
                                SincronizarUsers(linhaAlunoCartao, cnx, escAlunoCartao);
                            }
                        }

                        string auxLog = "Sincronização de SheduleRestr Realizada com Sucesso as " + DateTime.Now.ToString();
                        LOGERRO l = new LOGERRO();
                        l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 5, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "Final da Sincronização", auxLog, "", connectionStringVTMANAGER);

                        cnx.Close();
                    }
                }
                catch (Exception ex)
                {
                    // Restores the ScheduleRestr timestamp. Only an exception that escapes the
                    // loop, such as a failed class or student query, reaches this catch.
                    SetDataUltimaSincronizacaoScheduleRestr(dataHoraUltimaSincronizacaoScheduleRestr);

                    EventLog.WriteEntry("Ocorreu um erro no serviço " + ServiceName + " [EscLocal] Erro Original: " + ex.Message, EventLogEntryType.Error);
                    LOGERRO l = new LOGERRO();
                    l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 5, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "OnElapsedTime [ScheduleRestr]", ex.Message, "", connectionStringVTMANAGER);
                }
            }
            finally
            {
                timer.Enabled = true;
            }
        }

        /// <summary>
        /// Saves a new EscLocal timestamp into the executable's .config file. It opens a fresh
        /// Configuration, sets the value, saves only modified sections and refreshes the cached
        /// section. The key must already exist, because Settings[...] returns null for a missing
        /// key and the assignment then throws.
        /// </summary>
        private void SetDataUltimaSincronizacaoEscLocal(DateTime data)
        {
            System.Configuration.Configuration configuracao = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);
            AppSettingsSection sessaoAppSettings = configuracao.AppSettings;

            try
            {
                if (sessaoAppSettings != null)
                {
                    // A read-only or locked appSettings section skips the write without any error,
                    // so the timestamp on disk stays as it was.
                    if (!sessaoAppSettings.IsReadOnly() && !sessaoAppSettings.SectionInformation.IsLocked)
                    {
                        // Written in the current culture's default date-time format, which drops
                        // milliseconds. OnElapsedTime parses it back with the same culture, so a
                        // value written at 14:05:09.750 is read back as 14:05:09.
                        sessaoAppSettings.Settings["dataHoraUltimaSincronizacaoEscLocal"].Value = Convert.ToString(data);
                        configuracao.Save(System.Configuration.ConfigurationSaveMode.Modified);
                        // Makes later ConfigurationManager.AppSettings reads reload from disk.
                        // OnElapsedTime does not depend on this, because it opens a new
                        // Configuration on each run.
                        ConfigurationManager.RefreshSection("AppSettings");
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure is rethrown as a plain Exception that carries the original message
                // and stack text.
                throw new Exception(ex.Message + " " + ex.StackTrace);
            }
        }

        /// <summary>
        /// Decides whether the EscLocal phase runs today by comparing GetDiaAtual's 1–7 number with
        /// each entry of diasSemanaSincronizacaoEscLocal; "2;3;4;5;6" returns true from Monday to
        /// Friday. An empty entry, a non-number or a missing key throws inside the try and yields
        /// false. The loop stops at the first match, so "2;x" returns true on Monday but false on
        /// Tuesday, when "x" fails to convert.
        /// </summary>
        private bool PodeSincronizarEscLocal()
        {
            try
            {
                int diaAtual = GetDiaAtual(DateTime.Today.DayOfWeek.ToString());
                string[] diasPesquisa = diasSemanaSincronizacaoEscLocal.Split(';');

                foreach (string diaPesquisa in diasPesquisa)
                {
                    // Convert.ToInt16 accepts surrounding spaces, so " 3" matches Tuesday, while
                    // "3.0" throws and makes the whole check return false.
                    int dia = Convert.ToInt16(diaPesquisa);
                    if (diaAtual == dia)
                        return true;
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Creates or updates the stored school matching one incoming provider record, in its own
        /// transaction on cnx, and reports "IDLOCAL;IDPESSOA" through retorno. A new school is
        /// inserted with both ids set to 0, and retorno takes whatever AtualizarEscLocal returns.
        /// An existing school is compared field by field and saved only when its row ends in
        /// Modified state. On any exception it rolls back, logs and returns false.
        /// </summary>
        private bool SincronizarEscLocal(DsESCLOCAL.PROVIDERS_CONSULTARow linhaProvider, DsESCLOCAL.ESCLOCALDataTable dtLocal, OracleConnection cnx, ESCLOCAL escLocal, ref string retorno)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                // IDINTEGRACAO is held as text on this side, so the incoming value is converted
                // with ToString before every lookup in dtLocal.
                DsESCLOCAL.ESCLOCALRow linhaLocal = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString());
                if (linhaLocal == null)
                {
                    // New school: names are upper-cased, IDLOCAL and IDPESSOA are 0, and the fixed
                    // values shown fill ORIGEM, SITUACAO, ORIGEMCADASTRO, ATTDADOSPRXLOGIN and
                    // HABPRECADASTROALUNO. ANOLETIVOVIGENTE is the current calendar year. Optional
                    // source fields are copied only when present.
                    linhaLocal = dtLocal.NewESCLOCALRow();
                    linhaLocal.IDLOCAL = 0;
                    linhaLocal.IDINTEGRACAO = linhaProvider.IDINTEGRACAO.ToString(); ;
                    linhaLocal.ESFERA = linhaProvider.ESFERA;
                    linhaLocal.ORIGEM = 2;
                    linhaLocal.SITUACAO = 1;
                    linhaLocal.IDPESSOA = 0;
                    linhaLocal.NOMEPESSOA = linhaProvider.NOMEPESSOA.ToUpper();
                    linhaLocal.IDEMPRESA = idEmpresa;
                    linhaLocal.IDUSUARIOREGISTRO = idUsuario;
                    linhaLocal.ORIGEMCADASTRO = 2;
                    if (!linhaProvider.IsOBSERVACAONull()) linhaLocal.OBSERVACAO = linhaProvider.OBSERVACAO;
                    linhaLocal.NOMEFANTASIA = linhaProvider.NOMEFANTASIA.ToUpper();
                    if (!linhaProvider.IsCNPJNull()) linhaLocal.CNPJ = linhaProvider.CNPJ;
                    if (!linhaProvider.IsNOMECONTATONull()) linhaLocal.NOMECONTATO = linhaProvider.NOMECONTATO.ToUpper();
                    if (!linhaProvider.IsDEPARTAMENTOCONTATONull()) linhaLocal.DEPARTAMENTOCONTATO = linhaProvider.DEPARTAMENTOCONTATO.ToUpper();
                    linhaLocal.ATTDADOSPRXLOGIN = 1;
                    linhaLocal.ANOLETIVOVIGENTE = DateTime.Now.Year;
                    linhaLocal.HABPRECADASTROALUNO = 1;

                    // The row is added to the shared dtLocal, so a second record with the same
                    // IDINTEGRACAO later in this run takes the update branch instead of inserting
                    // again.
                    dtLocal.AddESCLOCALRow(linhaLocal);

                    // The caller splits retorno on ";" and parses two numbers from it.
                    retorno = escLocal.AtualizarEscLocal(linhaLocal, AcoesPagina.Incluir, cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                    transaction.Commit();
                }
                else
                {
                    // Update branch: each field below is overwritten only when it differs from the
                    // source. RowState is checked at the end to decide whether a save is needed.
                    dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).IDUSUARIOREGISTRO = idUsuario;

                    string aux = string.Empty;
                    string aux2 = string.Empty;

                    // Both sides are turned into strings first, so a DBNull reads as "", and a
                    // null on one side against an empty string on the other counts as equal. When
                    // the values differ, a null source value clears the stored field instead of
                    // copying.
                    aux = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString())["IDINEP"].ToString();
                    aux2 = linhaProvider["IDINEP"].ToString();
                    if (aux != aux2)
                    {
                        if (!linhaProvider.IsIDINEPNull())
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).IDINEP = linhaProvider.IDINEP;
                        else
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).SetIDINEPNull();
                    }

                    if (dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).SITUACAO != 1)
                    {
                        dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).SITUACAO = 1;
                    }

                    // Names are compared after ToUpper, so a change in letter case alone is not
                    // written.
                    if (dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).NOMEPESSOA.ToUpper() != linhaProvider.NOMEPESSOA.ToUpper())
                    {
                        dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).NOMEPESSOA = linhaProvider.NOMEPESSOA.ToUpper();
                    }

                    aux = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString())["OBSERVACAO"].ToString();
                    aux2 = linhaProvider["OBSERVACAO"].ToString();
                    if (aux != aux2)
                    {
                        if (!linhaProvider.IsOBSERVACAONull())
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).OBSERVACAO = linhaProvider.OBSERVACAO;
                        else
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).SetOBSERVACAONull();
                    }

                    if (dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).NOMEFANTASIA.ToUpper() != linhaProvider.NOMEFANTASIA.ToUpper())
                    {
                        dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).NOMEFANTASIA = linhaProvider.NOMEFANTASIA.ToUpper();
                    }

                    aux = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString())["CNPJ"].ToString();
                    aux2 = linhaProvider["CNPJ"].ToString();
                    if (aux != aux2)
                    {
                        if (!linhaProvider.IsCNPJNull())
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).CNPJ = linhaProvider.CNPJ;
                        else
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).SetCNPJNull();
                    }

                    aux = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString())["NOMECONTATO"].ToString().ToUpper();
                    aux2 = linhaProvider["NOMECONTATO"].ToString().ToUpper();
                    if (aux != aux2)
                    {
                        if (!linhaProvider.IsNOMECONTATONull())
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).NOMECONTATO = linhaProvider.NOMECONTATO.ToUpper();
                        else
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).SetNOMECONTATONull();
                    }

                    aux = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString())["DEPARTAMENTOCONTATO"].ToString().ToUpper();
                    aux2 = linhaProvider["DEPARTAMENTOCONTATO"].ToString().ToUpper();
                    if (aux != aux2)
                    {
                        if (!linhaProvider.IsDEPARTAMENTOCONTATONull())
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).DEPARTAMENTOCONTATO = linhaProvider.DEPARTAMENTOCONTATO.ToUpper();
                        else
                            dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).SetDEPARTAMENTOCONTATONull();
                    }

                    aux = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString())["ESFERA"].ToString();
                    aux2 = linhaProvider["ESFERA"].ToString();
                    if (aux != aux2)
                    {
                        dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).ESFERA = linhaProvider.ESFERA;
                    }

                    // Only a modified row is saved and committed. When it is not modified, the
                    // transaction is disposed without a commit and nothing has been written
                    // through it.
                    if (dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).RowState == DataRowState.Modified)
                    {
                        escLocal.AtualizarEscLocal(dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()), AcoesPagina.Alterar, cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                        transaction.Commit();
                    }

                    // Built from the stored row, so IDLOCAL 12 and IDPESSOA 345 give "12;345".
                    retorno = dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).IDLOCAL.ToString() + ";" + dtLocal.FindByIDINTEGRACAO(linhaProvider.IDINTEGRACAO.ToString()).IDPESSOA.ToString();
                }
                return true;
            }
            catch (Exception ex)
            {
                // Rolling back undoes only this school's record step. The method then logs the
                // provider id and name and returns false instead of throwing.
                transaction.Rollback();
                string aux = "IdProvider: " + linhaProvider.IDINTEGRACAO.ToString() + " | Nome Provider: " + linhaProvider.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 1, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarEscLocal", ex.Message, aux, connectionStringVTMANAGER);
                return false;
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Adds to the stored person every address type found in the source school record but
        /// missing here. Addresses that already exist with that type are never updated. Source
        /// types are mapped with GetTipoEnderecoDePRODATAParaVTManager, and all new rows are saved
        /// together in one transaction. Unlike the phone and e-mail steps, a failure is logged and
        /// then rethrown, which ends the EscLocal phase in OnElapsedTime.
        /// </summary>
        private void SincronizarEscLocalEndereco(DsESCLOCAL.PROVIDERS_CONSULTARow linhaProvider, OracleConnection cnx, decimal idPessoa, decimal idLocal)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                PESSOAENDERECO pessoaEndereco = new PESSOAENDERECO();

                DsPESSOAENDERECO.PROVIDER_ENDERECODataTable dtProviderEndereco = new DsPESSOAENDERECO.PROVIDER_ENDERECODataTable();
                // Source addresses are read through connectionStringPRODATA, and the person's
                // addresses through connectionStringVTMANAGER with a null second filter. The
                // transaction on cnx is used only for the final save.
                dtProviderEndereco = pessoaEndereco.GetEnderecoProvider(linhaProvider.IDINTEGRACAO.ToString(), connectionStringPRODATA);

                DsPESSOAENDERECO.PESSOAENDERECODataTable dtPessoaEndereco = new DsPESSOAENDERECO.PESSOAENDERECODataTable();
                dtPessoaEndereco = pessoaEndereco.GetPessoaEndereco(idPessoa.ToString(), null, connectionStringVTMANAGER);

                if (dtProviderEndereco.Rows.Count > 0)
                {
                    MUNICIPIO municipio = new MUNICIPIO();

                    // The default UF, municipality and country settings are read only when there
                    // is at least one source address. A failure here is handled like any other
                    // failure in this method.
                    string ufPadrao = Convert.ToString(config.AppSettings.Settings["ufPadrao"].Value);
                    string nomeMunicipioPadrao = Convert.ToString(config.AppSettings.Settings["nomeMunicipioPadrao"].Value);
                    decimal idMunicipioPadrao = Convert.ToDecimal(Convert.ToString(config.AppSettings.Settings["idMunicipioPadrao"].Value));
                    decimal idPaisPatria = Convert.ToDecimal(Convert.ToString(config.AppSettings.Settings["idPaisPatria"].Value));

                    foreach (DsPESSOAENDERECO.PROVIDER_ENDERECORow linhaProviderEndereco in dtProviderEndereco)
                    {
                        //PEGA O ENDEREÇO DE ACORDO COM O TIPO DE ENDEREÇO DA PRODATA (CONVERTE)
                        decimal tipo = pessoaEndereco.GetTipoEnderecoDePRODATAParaVTManager(Convert.ToInt32(linhaProviderEndereco.IDTIPOENDERECO.ToString()));
                        // The lookup key is the person plus the mapped type. Two source addresses
                        // that map to the same type therefore produce one new row: the first is
                        // added to dtPessoaEndereco and the second then finds it.
                        DsPESSOAENDERECO.PESSOAENDERECORow linhaPessoaEndereco = dtPessoaEndereco.FindByIDPESSOATIPO(idPessoa, tipo);

                        if (linhaPessoaEndereco == null)
                        {
                            linhaPessoaEndereco = dtPessoaEndereco.NewPESSOAENDERECORow();
                            linhaPessoaEndereco.IDPESSOA = idPessoa;
                            linhaPessoaEndereco.IDPESSOAENDERECO = 0;
                            // A missing street is stored as the literal "ND"; other missing parts
                            // stay null.
                            if (!linhaProviderEndereco.IsLOGRADOURONull()) linhaPessoaEndereco.LOGRADOURO = linhaProviderEndereco.LOGRADOURO; else linhaPessoaEndereco.LOGRADOURO = "ND";
                            if (!linhaProviderEndereco.IsNUMERONull()) linhaPessoaEndereco.NUMERO = linhaProviderEndereco.NUMERO.ToUpper(); else linhaPessoaEndereco.SetNUMERONull();
                            if (!linhaProviderEndereco.IsBAIRRONull()) linhaPessoaEndereco.BAIRRO = linhaProviderEndereco.BAIRRO.ToUpper(); else linhaPessoaEndereco.SetBAIRRONull();
                            if (!linhaProviderEndereco.IsCOMPLEMENTONull()) linhaPessoaEndereco.COMPLEMENTO = linhaProviderEndereco.COMPLEMENTO.ToUpper(); else linhaPessoaEndereco.SetCOMPLEMENTONull();
                            if (!linhaProviderEndereco.IsCEPNull())
                            {
                                // An 8-character postal code is split 5+3 with a dash, so
                                // "12345678" is stored as "12345-678". Any other length is stored
                                // unchanged.
                                if (linhaProviderEndereco.CEP.Length == 8)
                                {
                                    linhaPessoaEndereco.CEP = linhaProviderEndereco.CEP.Substring(0, 5) + '-' + linhaProviderEndereco.CEP.Substring(5, 3);
                                }
                                else
                                {
                                    linhaPessoaEndereco.CEP = linhaProviderEndereco.CEP;
                                }
                            }
                            else
                            {
                                linhaPessoaEndereco.SetCEPNull();
                            }
                            linhaPessoaEndereco.SITUACAO = 1;
                            // PRINCIPAL is 1 only for the type equal to DomTipoEndereco.Comercial.
                            // GetHashCode on an int-backed enum returns its underlying integer,
                            // which is what TIPO is compared with.
                            linhaPessoaEndereco.PRINCIPAL = (tipo == (decimal)Classes.Dominio.DomTipoEndereco.Comercial.GetHashCode()) ? 1 : 0;
                            linhaPessoaEndereco.TIPO = tipo;
                            // An address in the configured default UF and city takes the
                            // configured ids without a lookup. The comparison is exact and
                            // case-sensitive, so "sp" does not match "SP".
                            if (linhaProviderEndereco.UF == ufPadrao && linhaProviderEndereco.CIDADE == nomeMunicipioPadrao)
                            {
                                linhaPessoaEndereco.UF = ufPadrao.ToUpper();
                                linhaPessoaEndereco.IDMUNICIPIO = idMunicipioPadrao;
                                linhaPessoaEndereco.IDPAIS = idPaisPatria;
                            }
                            else
                            {
                                //PEGA O ID DO MUNICIPIO DE VTMANAGER REFERENTE A CIDADE DA PRODATA
                                DsMUNICIPIO.MUNICIPIODataTable dtMunicipio = municipio.GetMunicipio(null, linhaProviderEndereco.CIDADE, null, linhaProviderEndereco.UF, null, null, connectionStringVTMANAGER);

                                // The first municipality row found supplies UF, municipality id
                                // and country. When none is found, the exception below rolls back
                                // every new address of this school and, through the rethrow, ends
                                // the EscLocal phase.
                                if (dtMunicipio != null && dtMunicipio.Rows.Count > 0)
                                {
                                    linhaPessoaEndereco.UF = dtMunicipio[0].UF.ToUpper();
                                    linhaPessoaEndereco.IDMUNICIPIO = dtMunicipio[0].IDMUNICIPIO;
                                    linhaPessoaEndereco.IDPAIS = dtMunicipio[0].IDPAIS;
                                }
                                else
                                {
                                    throw new Exception("Ocorreu um Erro na Sincronização da Instituição de Ensino [" + linhaProvider.IDINTEGRACAO.ToString() + "] - [" + linhaProvider.NOMEPESSOA + "]. Motivo: O Município [" + linhaProviderEndereco.CIDADE + " ] não está cadastrado na base de dados do VT Manager.");
                                }
                            }

                            dtPessoaEndereco.AddPESSOAENDERECORow(linhaPessoaEndereco);
                        }
                    }
                }

                // GetChanges returns null when no row was added. In that case nothing is saved and
                // the transaction is disposed without a commit.
                if (dtPessoaEndereco.GetChanges() != null)
                {
                    pessoaEndereco.AtualizarPessoaEndereco(dtPessoaEndereco.GetChanges(), cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                string aux = "IdProvider: " + linhaProvider.IDINTEGRACAO.ToString() + " | Nome Provider: " + linhaProvider.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 1, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarEscLocalEndereco", ex.Message, aux, connectionStringVTMANAGER);

                // The rethrown exception carries only the message. OnElapsedTime's EscLocal catch
                // then restores the timestamp and logs the error again.
                throw new Exception(ex.Message);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Adds to the stored person any phone number from the school's source record that is not
        /// already stored under the same mapped type. Existing numbers are never changed or
        /// removed. Failures are rolled back and logged but not rethrown, so the e-mail step and
        /// the later schools still run.
        /// </summary>
        private void SincronizarEscLocalTelefone(DsESCLOCAL.PROVIDERS_CONSULTARow linhaProvider, OracleConnection cnx, decimal idPessoa, decimal idLocal)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                PESSOATELEFONE pessoaTelefone = new PESSOATELEFONE();

                DsPESSOATELEFONE.PROVIDER_FONEDataTable dtProviderFone = new DsPESSOATELEFONE.PROVIDER_FONEDataTable();
                dtProviderFone = pessoaTelefone.GetTelefoneProvider(linhaProvider.IDINTEGRACAO.ToString(), connectionStringPRODATA);

                DsPESSOATELEFONE.PESSOATELEFONEDataTable dtPessoaFone = new DsPESSOATELEFONE.PESSOATELEFONEDataTable();
                dtPessoaFone = pessoaTelefone.GetPessoaTelefone(idPessoa.ToString(), null, connectionStringVTMANAGER);

                if (dtProviderFone.Rows.Count > 0)
                {
                    foreach (DsPESSOATELEFONE.PROVIDER_FONERow linhaProviderFone in dtProviderFone)
                    {
                        //PEGA O TELEFONE DE ACORDO COM O TIPO DE TELEFONE DA PRODATA (CONVERTE)
                        // A 10-digit phone is stored formatted as area code plus 4+4 digits, so
                        // "1133334444" becomes "(11) 3333-4444"; the lookup uses that stored form.
                        string telefoneGravado = (linhaProviderFone.TELEFONE.Length == 10) ? string.Format("({0}) {1}-{2}", linhaProviderFone.TELEFONE.Substring(0, 2), linhaProviderFone.TELEFONE.Substring(2, 4), linhaProviderFone.TELEFONE.Substring(6, 4)) : linhaProviderFone.TELEFONE;
                        // The key is the person, the stored form of the number and the mapped
                        // type, so the same number under two types gives two rows. Numbers of any
                        // length other than 10 are stored and looked up exactly as received.
                        DsPESSOATELEFONE.PESSOATELEFONERow linhaPessoaFone = dtPessoaFone.FindByIDPESSOATELEFONETIPO(idPessoa, telefoneGravado, pessoaTelefone.GetTipoTelefoneDeProdataParaVTManager(Convert.ToInt32(linhaProviderFone.TIPO)));

                        if (linhaPessoaFone == null)
                        {
                            linhaPessoaFone = dtPessoaFone.NewPESSOATELEFONERow();
                            linhaPessoaFone.IDPESSOA = idPessoa;
                            linhaPessoaFone.IDPESSOATELEFONE = 0;
                            linhaPessoaFone.SetIDPESSOAENDERECONull();
                            linhaPessoaFone.SITUACAO = 1;
                            linhaPessoaFone.TIPO = pessoaTelefone.GetTipoTelefoneDeProdataParaVTManager(Convert.ToInt32(linhaProviderFone.TIPO.ToString()));
                            linhaPessoaFone.TELEFONE = telefoneGravado;

                            dtPessoaFone.AddPESSOATELEFONERow(linhaPessoaFone);
                        }
                    }
                }
                if (dtPessoaFone.GetChanges() != null)
                {
                    pessoaTelefone.AtualizarPessoaTelefone(dtPessoaFone.GetChanges(), cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                string aux = "IdProvider: " + linhaProvider.IDINTEGRACAO.ToString() + " | Nome Provider: " + linhaProvider.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 1, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarEscLocalTelefone", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        private void SincronizarEscLocalMail(DsESCLOCAL.PROVIDERS_CONSULTARow linhaProvider, OracleConnection cnx, decimal idPessoa, decimal idLocal)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                PESSOAENDERECOELETRONICO pessoaEnderecoEletronico = new PESSOAENDERECOELETRONICO();

                DsPESSOAENDERECOELETRONICO.PROVIDER_EMAILDataTable dtProviderEmail = new DsPESSOAENDERECOELETRONICO.PROVIDER_EMAILDataTable();
                dtProviderEmail = pessoaEnderecoEletronico.GetEmailProvider(linhaProvider.IDINTEGRACAO.ToString(), connectionStringPRODATA);

                DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable dtPessoaEmail = new DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable();
                dtPessoaEmail = pessoaEnderecoEletronico.GetPessoaEnderecoEletronico(idPessoa.ToString(), null, connectionStringVTMANAGER);

                if (dtProviderEmail.Rows.Count > 0)
                {
                    foreach (DsPESSOAENDERECOELETRONICO.PROVIDER_EMAILRow linhaProviderEmail in dtProviderEmail)
                    {
                        DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICORow linhaPessoaEmail = dtPessoaEmail.FindByIDPESSOADESCRICAO(idPessoa, linhaProviderEmail.DESCRICAO.ToLower());

                        if (linhaPessoaEmail == null)
                        {
                            linhaPessoaEmail = dtPessoaEmail.NewPESSOAENDERECOELETRONICORow();
                            linhaPessoaEmail.IDPESSOA = idPessoa;
                            linhaPessoaEmail.IDPESSOAENDERECOELETRONICO = 0;
                            linhaPessoaEmail.SITUACAO = 1;
                            linhaPessoaEmail.TIPO = 2;
                            linhaPessoaEmail.PRINCIPAL = 0;
                            linhaPessoaEmail.DESCRICAO = linhaProviderEmail.DESCRICAO.ToLower();
                            dtPessoaEmail.AddPESSOAENDERECOELETRONICORow(linhaPessoaEmail);
                        }
                    }
                }

                if (dtPessoaEmail.GetChanges() != null)
                {
                    pessoaEnderecoEletronico.AtualizarPessoaEnderecoTelefone(dtPessoaEmail.GetChanges(), cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                string aux = "IdProvider: " + linhaProvider.IDINTEGRACAO.ToString() + " | Nome Provider: " + linhaProvider.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 1, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarEscLocalMail", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }

        /// <summary>
        /// Same as SetDataUltimaSincronizacaoEscLocal, for the dataHoraUltimaSincronizacaoProviders
        /// key.
        /// </summary>
        private void SetDataUltimaSincronizacaoProviders(DateTime data)
        {
            System.Configuration.Configuration configuracao = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);
            AppSettingsSection sessaoAppSettings = configuracao.AppSettings;

            try
            {
                if (sessaoAppSettings != null)
                {
                    if (!sessaoAppSettings.IsReadOnly() && !sessaoAppSettings.SectionInformation.IsLocked)
                    {
                        sessaoAppSettings.Settings["dataHoraUltimaSincronizacaoProviders"].Value = Convert.ToString(data);
                        configuracao.Save(System.Configuration.ConfigurationSaveMode.Modified);
                        ConfigurationManager.RefreshSection("AppSettings");
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + " " + ex.StackTrace);
            }
        }

        /// <summary>
        /// Weekday gate for the Providers phase. It follows the same rules as
        /// PodeSincronizarEscLocal, using diasSemanaSincronizacaoProviders.
        /// </summary>
        private bool PodeSincronizarProviders()
        {
            try
            {
                int diaAtual = GetDiaAtual(DateTime.Today.DayOfWeek.ToString());
                string[] diasPesquisa = diasSemanaSincronizacaoProviders.Split(';');

                foreach (string diaPesquisa in diasPesquisa)
                {
                    int dia = Convert.ToInt16(diaPesquisa);
                    if (diaAtual == dia)
                        return true;
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Writes one stored school back to the provider tables of the connectionStringPRODATA
        /// database. It updates the name, trade name and contact fields, then, when present,
        /// retires the current CNPJ and INEP documents and inserts new active ones. All writes
        /// share one transaction, so either the record and its documents are committed together or
        /// none of them are. Failures are logged and not rethrown.
        /// </summary>
        private void SincronizarProviders(DsESCLOCAL.ESCLOCALRow drLocal, OracleConnection cnx, ESCLOCAL escLocal)
        {
            int seqDoc = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                DateTime dataHoraAtual = DateTime.Now;

                /* INÍCIO Atualiza Provider no PRODATA */
                DsESCLOCALTableAdapters.PROVIDERSTableAdapter providerTableAdapter = new DsESCLOCALTableAdapters.PROVIDERSTableAdapter();
                providerTableAdapter.Connection = cnx;
                providerTableAdapter.Transaction = transaction;
                // The provider is found by IDINTEGRACAO converted to decimal, so a non-numeric
                // IDINTEGRACAO throws and rolls back the whole step. Absent optional contact
                // fields are sent as null.
                providerTableAdapter.Update(drLocal.NOMEPESSOA.ToUpper(), drLocal.NOMEFANTASIA.ToUpper(), (drLocal.IsNOMECONTATONull()) ? null : drLocal.NOMECONTATO.ToUpper(), dataHoraAtual, nomeUsuarioProdata, (drLocal.IsDEPARTAMENTOCONTATONull()) ? null : drLocal.DEPARTAMENTOCONTATO.ToUpper(), Convert.ToDecimal(drLocal.IDINTEGRACAO));
                /* FINAL Atualiza Provider */

                /* INÍCIO Inclui CNPJ do Provider */
                if (!drLocal.IsCNPJNull())
                {
                    // Two adapters share the connection and transaction: one performs the
                    // inactivation and the insert, the other the highest-sequence query.
                    DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter providerDocumentTableAdapter = new DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter();
                    providerDocumentTableAdapter.Connection = cnx;
                    providerDocumentTableAdapter.Transaction = transaction;

                    DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter providerDocumentTableAdapter2 = new DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter();
                    providerDocumentTableAdapter2.Connection = cnx;
                    providerDocumentTableAdapter2.Transaction = transaction;

                    //INATIVA CNPJ JA CADASTRADO E INCLUI NOVO
                    providerDocumentTableAdapter.InativaDocByProviderAndTipo(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drLocal.IDINTEGRACAO), idTipoDocCNPJ);
                    //PEGA PROXIMA SEQ DOCUMENTO DO PROVIDER
                    decimal? seq = providerDocumentTableAdapter2.GetMaxSeqDocByProvider(decimal.Parse(drLocal.IDINTEGRACAO));
                    // The next sequence is the provider's highest document number plus one, or 1
                    // when it has none. The query takes only the provider id, so the numbering is
                    // shared by all document types. The INEP query below runs in the same
                    // transaction and sees the CNPJ just inserted: with a highest number of 3, the
                    // CNPJ gets 4 and the INEP 5.
                    if (seq == null)
                        seq = seqDoc;
                    else
                        seq = seq + seqDoc;

                    // Dots, dashes and slashes are removed, so "12.345.678/0001-00" is stored as
                    // "12345678000100". The new document is inserted with status "A".
                    providerDocumentTableAdapter.Insert(decimal.Parse(drLocal.IDINTEGRACAO), idTipoDocCNPJ, seq.Value, drLocal.CNPJ.Replace(".", "").Replace("-", "").Replace("/", ""), "A", dataHoraAtual, nomeUsuarioProdata);
                }
                /* FINAL Inclui CNPJ do Provider */

                /* INÍCIO Inclui INEP do Provider */
                if (!drLocal.IsIDINEPNull())
                {
                    DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter providerDocumentTableAdapter = new DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter();
                    providerDocumentTableAdapter.Connection = cnx;
                    providerDocumentTableAdapter.Transaction = transaction;

                    DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter providerDocumentTableAdapter2 = new DsESCLOCALTableAdapters.PROVIDERDOCUMENTSTableAdapter();
                    providerDocumentTableAdapter2.Connection = cnx;
                    providerDocumentTableAdapter2.Transaction = transaction;

                    //INATIVA INEP JA CADASTRADO E INCLUI NOVO
                    providerDocumentTableAdapter.InativaDocByProviderAndTipo(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drLocal.IDINTEGRACAO), idTipoDocINEP);
                    //PEGA PROXIMA SEQ DOCUMENTO DO PROVIDER
                    decimal? seq = providerDocumentTableAdapter2.GetMaxSeqDocByProvider(decimal.Parse(drLocal.IDINTEGRACAO));
                    if (seq == null)
                        seq = seqDoc;
                    else
                        seq = seq + seqDoc;

                    // The INEP value goes through the same punctuation stripping as the CNPJ and
                    // gets the next number in the shared sequence.
                    providerDocumentTableAdapter.Insert(decimal.Parse(drLocal.IDINTEGRACAO), idTipoDocINEP, seq.Value, drLocal.IDINEP.Replace(".", "").Replace("-", "").Replace("/", ""), "A", dataHoraAtual, nomeUsuarioProdata);
                }
                /* FINAL Inclui INEP do Provider */

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();

                string aux = "IdProvider: " + drLocal.IDINTEGRACAO.ToString() + " | Nome Provider: " + drLocal.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 2, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarProviders", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Rewrites the school's addresses on the connectionStringPRODATA side.
        /// InativaEnderecoByProvider runs first for the provider, then each active address of the
        /// stored person is inserted again with a new sequence number and status "A". Both happen
        /// in one transaction, so a failure undoes the inactivation as well. When there are no
        /// active addresses, only the inactivation is committed. Errors are logged, not rethrown.
        /// </summary>
        private void SincronizarProvidersEndereco(DsESCLOCAL.ESCLOCALRow drLocal, OracleConnection cnx, PESSOAENDERECO pessoaEndereco)
        {
            int seqAdd = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                /* INÍCIO Inclui Endereco do Provider */
                DsPESSOAENDERECOTableAdapters.PROVIDERADDRESSESTableAdapter providerAddressesTableAdapter = new DsPESSOAENDERECOTableAdapters.PROVIDERADDRESSESTableAdapter();
                providerAddressesTableAdapter.Connection = cnx;
                providerAddressesTableAdapter.Transaction = transaction;

                DateTime dataHoraAtual = DateTime.Now;

                //INATIVA ENDEREÇOS CADASTRADOS E INCLUI NOVOS
                providerAddressesTableAdapter.InativaEnderecoByProvider(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drLocal.IDINTEGRACAO));

                DsPESSOAENDERECO.PESSOAENDERECODataTable dtPessoaEndereco = new DsPESSOAENDERECO.PESSOAENDERECODataTable();
                // Only active addresses are read; the filter is DomAtivoInativo.Ativo's integer
                // value as a string.
                dtPessoaEndereco = pessoaEndereco.GetPessoaEndereco(drLocal.IDPESSOA.ToString(), DomAtivoInativo.Ativo.GetHashCode().ToString(), connectionStringVTMANAGER);
                
                if(dtPessoaEndereco.Rows.Count > 0)
                {
                    DsPESSOAENDERECOTableAdapters.PROVIDERADDRESSESTableAdapter addressesTableAdapter = new DsPESSOAENDERECOTableAdapters.PROVIDERADDRESSESTableAdapter();
                    addressesTableAdapter.Connection = cnx;
                    addressesTableAdapter.Transaction = transaction;

                    int tipoEndereco;
                    string ufPadrao = Convert.ToString(config.AppSettings.Settings["ufPadrao"].Value);

                    foreach (DsPESSOAENDERECO.PESSOAENDERECORow linhaPessoaEndereco in dtPessoaEndereco)
                    {
                        //CONVERTE TIPO ENDEREÇO VTMANAGER PARA PRODATA
                        tipoEndereco = pessoaEndereco.GetTipoEnderecoDeVTManagerParaPRODATA(Convert.ToInt32(linhaPessoaEndereco.TIPO));

                        // The sequence is read again inside the transaction for every row, so each
                        // insert sees the previous one. The numbers run max+1, max+2, and so on,
                        // and a provider with no addresses starts at 1.
                        decimal? seq = addressesTableAdapter.GetUltimaSeqAddByProvider(Convert.ToDecimal(drLocal.IDINTEGRACAO));
                        if (seq == null)
                            seq = seqAdd;
                        else
                            seq = seq + seqAdd;

                        // A null UF falls back to ufPadrao. Text fields are upper-cased, and the
                        // postal code loses its dash, so "12345-678" becomes "12345678".
                        providerAddressesTableAdapter.Insert(Convert.ToDecimal(drLocal.IDINTEGRACAO), tipoEndereco, seq.Value, (linhaPessoaEndereco.IsUFNull()) ? ufPadrao : linhaPessoaEndereco.UF.ToUpper(), (linhaPessoaEndereco.IsLOGRADOURONull()) ? null : linhaPessoaEndereco.LOGRADOURO.ToUpper(), (linhaPessoaEndereco.IsNUMERONull()) ? null : linhaPessoaEndereco.NUMERO.ToUpper(), (linhaPessoaEndereco.IsCOMPLEMENTONull()) ? null : linhaPessoaEndereco.COMPLEMENTO.ToUpper(), (linhaPessoaEndereco.IsBAIRRONull()) ? null : linhaPessoaEndereco.BAIRRO.ToUpper(), (linhaPessoaEndereco.IsNOMEMUNICIPIONull()) ? null : linhaPessoaEndereco.NOMEMUNICIPIO.ToUpper(), (linhaPessoaEndereco.IsCEPNull()) ? null : linhaPessoaEndereco.CEP.Replace("-", ""), "A", dataHoraAtual, nomeUsuarioProdata);
                    }
                }
                /* FINAL Inclui Endereço do Provider */

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();

                string aux = "IdProvider: " + drLocal.IDINTEGRACAO.ToString() + " | Nome Provider: " + drLocal.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 2, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarProvidersEndereco", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Same inactivate-then-reinsert pattern as SincronizarProvidersEndereco, applied to phone
        /// numbers. InativaTelefoneByProvider runs first, then each active stored phone is split
        /// into area code and number by its length and inserted.
        /// </summary>
        private void SincronizarProvidersTelefone(DsESCLOCAL.ESCLOCALRow drLocal, OracleConnection cnx, PESSOATELEFONE pessoaTelefone)
        {
            int seqFone = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                /* INÍCIO Inclui Telefone do Provider */
                DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter providerTelephonesTableAdapter = new DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter();
                providerTelephonesTableAdapter.Connection = cnx;
                providerTelephonesTableAdapter.Transaction = transaction;

                DateTime dataHoraAtual = DateTime.Now;

                //INATIVA FONES CADASTRADOS E INCLUI NOVOS
                providerTelephonesTableAdapter.InativaTelefoneByProvider(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drLocal.IDINTEGRACAO));

                DsPESSOATELEFONE.PESSOATELEFONEDataTable dtPessoaTelefone = new DsPESSOATELEFONE.PESSOATELEFONEDataTable();
                dtPessoaTelefone = pessoaTelefone.GetPessoaTelefone(drLocal.IDPESSOA.ToString(), DomAtivoInativo.Ativo.GetHashCode().ToString(), connectionStringVTMANAGER);

                if (dtPessoaTelefone.Rows.Count > 0)
                {
                    DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter telephonesTableAdapter = new DsPESSOATELEFONETableAdapters.PROVIDERTELEPHONESTableAdapter();
                    telephonesTableAdapter.Connection = cnx;
                    telephonesTableAdapter.Transaction = transaction;

                    int tipoTelefone;
                    foreach (DsPESSOATELEFONE.PESSOATELEFONERow linhaPessoaTelefone in dtPessoaTelefone)
                    {
                        //CONVERTE TIPO TELEFONE VTMANAGER PARA PRODATA
                        tipoTelefone = pessoaTelefone.GetTipoTelefoneDeVTManagerParaProdata(Convert.ToInt32(linhaPessoaTelefone.TIPO));
                        // ddd stays null for lengths other than 10 and 14. It also stays null when
                        // the area-code characters are not numeric, because the catch swallows the
                        // conversion error.
                        decimal? ddd = null;

                        try
                        {
                            // A plain 10-character value, or the 14-character "(11) 3333-4444"
                            // form, is split into a 2-digit area code and an 8-digit number.
                            // Other values are sent whole with no area code.
                            if (linhaPessoaTelefone.TELEFONE.Length == 10)
                            {
                                ddd = Convert.ToDecimal((linhaPessoaTelefone.TELEFONE.Substring(0, 2)));
                            }
                            else if (linhaPessoaTelefone.TELEFONE.Length == 14)
                            {
                                ddd = Convert.ToDecimal((linhaPessoaTelefone.TELEFONE.Substring(1, 2)));
                            }
                        }
                        catch
                        {
                            ddd = null;
                        }

                        decimal? seq = telephonesTableAdapter.GetUltimaSeqTelByProvider(Convert.ToDecimal(drLocal.IDINTEGRACAO));
                        if (seq == null)
                            seq = seqFone;
                        else
                            seq = seq + seqFone;

                        // "1133334444" sends ddd 11 and number "33334444". "(11) 3333-4444" takes
                        // the nine characters "3333-4444" and drops the dash, sending ddd 11 and
                        // "33334444". "33334444" sends a null ddd and the value unchanged.
                        providerTelephonesTableAdapter.Insert(Convert.ToDecimal(drLocal.IDINTEGRACAO), tipoTelefone, seq.Value, ddd, (linhaPessoaTelefone.TELEFONE.Length == 10) ? linhaPessoaTelefone.TELEFONE.Substring(2, 8) : (linhaPessoaTelefone.TELEFONE.Length == 14) ? linhaPessoaTelefone.TELEFONE.Substring(5, 9).Replace("-", "") : linhaPessoaTelefone.TELEFONE, "A", dataHoraAtual, nomeUsuarioProdata);
                    }
                }
                /* FINAL Inclui Telefone do Provider */

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();

                string aux = "IdProvider: " + drLocal.IDINTEGRACAO.ToString() + " | Nome Provider: " + drLocal.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 2, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarProvidersTelefone", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Same inactivate-then-reinsert pattern, applied to e-mails: InativaEmailByProvider runs
        /// first, then each active stored e-mail is inserted lower-cased with a fresh sequence
        /// number.
        /// </summary>
        private void SincronizarProvidersEmail(DsESCLOCAL.ESCLOCALRow drLocal, OracleConnection cnx, PESSOAENDERECOELETRONICO pessoaEnderecoEletronico)
        {
            int seqEM = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                /* INÍCIO Inclui EMAIL do Provider */
                DsPESSOAENDERECOELETRONICOTableAdapters.PROVIDEREMAILSTableAdapter providerEmailsTableAdapter = new DsPESSOAENDERECOELETRONICOTableAdapters.PROVIDEREMAILSTableAdapter();
                providerEmailsTableAdapter.Connection = cnx;
                providerEmailsTableAdapter.Transaction = transaction;
                DateTime dataHoraAtual = DateTime.Now;

                //INATIVA E-MAIL DO PROVIDER
                providerEmailsTableAdapter.InativaEmailByProvider(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drLocal.IDINTEGRACAO));

                DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable dtPessoaEnderecoEletronico = new DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable();
                dtPessoaEnderecoEletronico = pessoaEnderecoEletronico.GetPessoaEnderecoEletronico(drLocal.IDPESSOA.ToString(), DomAtivoInativo.Ativo.GetHashCode().ToString(), connectionStringVTMANAGER);

                if (dtPessoaEnderecoEletronico.Rows.Count > 0)
                {
                    DsPESSOAENDERECOELETRONICOTableAdapters.PROVIDEREMAILSTableAdapter emailsTableAdapter = new DsPESSOAENDERECOELETRONICOTableAdapters.PROVIDEREMAILSTableAdapter();
                    emailsTableAdapter.Connection = cnx;
                    emailsTableAdapter.Transaction = transaction;

                    foreach (DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICORow linhaPessoaEmail in dtPessoaEnderecoEletronico)
                    {
                        decimal? seq = emailsTableAdapter.GetUltimaSeqEMByProvider(Convert.ToDecimal(drLocal.IDINTEGRACAO));
                        if (seq == null)
                            seq = seqEM;
                        else
                            seq = seq + seqEM;

                        // Every e-mail gets idTipoEmailTrabalhoProdata, whatever type it has on
                        // the stored side.
                        providerEmailsTableAdapter.Insert(Convert.ToDecimal(drLocal.IDINTEGRACAO), idTipoEmailTrabalhoProdata, seq.Value, linhaPessoaEmail.DESCRICAO.ToLower(), "A", dataHoraAtual, nomeUsuarioProdata);
                    }
                }
                /* FINAL Inclui EMAIL do Provider */

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();

                string aux = "IdProvider: " + drLocal.IDINTEGRACAO.ToString() + " | Nome Provider: " + drLocal.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 2, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarProvidersEmail", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }

        /// <summary>
        /// Same as SetDataUltimaSincronizacaoEscLocal, for the
        /// dataHoraUltimaSincronizacaoEscAlunoCartao key.
        /// </summary>
        private void SetDataUltimaSincronizacaoEscAlunoCartao(DateTime data)
        {
            System.Configuration.Configuration configuracao = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);
            AppSettingsSection sessaoAppSettings = configuracao.AppSettings;

            try
            {
                if (sessaoAppSettings != null)
                {
                    if (!sessaoAppSettings.IsReadOnly() && !sessaoAppSettings.SectionInformation.IsLocked)
                    {
                        sessaoAppSettings.Settings["dataHoraUltimaSincronizacaoEscAlunoCartao"].Value = Convert.ToString(data);
                        configuracao.Save(System.Configuration.ConfigurationSaveMode.Modified);
                        ConfigurationManager.RefreshSection("AppSettings");
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + " " + ex.StackTrace);
            }
        }

        /// <summary>
        /// Weekday gate for the Aluno/Cartão phase. It follows the same rules as
        /// PodeSincronizarEscLocal, using diasSemanaSincronizacaoEscAlunoCartao.
        /// </summary>
        private bool PodeSincronizarEscAlunoCartao()
        {
            try
            {
                int diaAtual = GetDiaAtual(DateTime.Today.DayOfWeek.ToString());
                string[] diasPesquisa = diasSemanaSincronizacaoEscAlunoCartao.Split(';');

                foreach (string diaPesquisa in diasPesquisa)
                {
                    int dia = Convert.ToInt16(diaPesquisa);
                    if (diaAtual == dia)
                        return true;
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Stores one student and card from the source query by building a one-row ESCALUNOCARTAO
        /// table and passing it to Gravar inside its own transaction. IDPESSOA, IDALUNO and IDLOCAL
        /// are sent as 0. retorno receives Gravar's result, and the caller parses its first
        /// ";"-separated field as the person id. On failure it rolls back, logs and returns false.
        /// </summary>
        private bool SincronizarEscAlunoCartao(DsESCALUNOCARTAO.STUDENTS_CONSULTARow linhaStudents, OracleConnection cnx, ESCALUNOCARTAO escAlunoCartao, ref string retorno)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                DsESCALUNOCARTAO.ESCALUNOCARTAODataTable dtCadastroAluno = new DsESCALUNOCARTAO.ESCALUNOCARTAODataTable();
                DsESCALUNOCARTAO.ESCALUNOCARTAORow drCadastroAluno = dtCadastroAluno.NewESCALUNOCARTAORow();
                drCadastroAluno.IDPESSOA = 0;
                drCadastroAluno.NOMEPESSOA = linhaStudents.NOMEUSUARIO;
                drCadastroAluno.IDEMPRESA = idEmpresa;
                drCadastroAluno.IDUSUARIOREGISTRO = idUsuario;
                drCadastroAluno.ORIGEMCADASTRO = 2;
                if (!linhaStudents.IsOBSERVACAONull())
                    drCadastroAluno.OBSERVACAO = linhaStudents.OBSERVACAO;
                else
                    drCadastroAluno.SetOBSERVACAONull();

                drCadastroAluno.DATANASCIMENTO = linhaStudents.DATANASCIMENTO;
                drCadastroAluno.SEXO = linhaStudents.SEXO;
                // A missing mother's name is stored as the literal "ND", while a missing father's
                // name stays null.
                if (!linhaStudents.IsNOMEMAENull())
                    drCadastroAluno.NOMEMAE = linhaStudents.NOMEMAE;
                else
                    drCadastroAluno.NOMEMAE = "ND";

                if (!linhaStudents.IsNOMEPAINull())
                    drCadastroAluno.NOMEPAI = linhaStudents.NOMEPAI;
                else
                    drCadastroAluno.SetNOMEPAINull();

                // RG and CPF are copied only when they fit the column's MaxLength. A longer value
                // is set to null rather than truncated.
                if (!linhaStudents.IsRGNUMERONull() && linhaStudents.RGNUMERO.Length <= drCadastroAluno.Table.Columns["RGNUMERO"].MaxLength)
                    drCadastroAluno.RGNUMERO = linhaStudents.RGNUMERO;
                else
                    drCadastroAluno.SetRGNUMERONull();

                drCadastroAluno.IsRGORGAONull();

                drCadastroAluno.IsRGUFNull();

                if (!linhaStudents.IsCPFNull() && linhaStudents.CPF.Length <= drCadastroAluno.Table.Columns["CPF"].MaxLength)
                    drCadastroAluno.CPF = linhaStudents.CPF;
                else
                    drCadastroAluno.SetCPFNull();

                if (!linhaStudents.IsIDPAISNASCNull())
                    drCadastroAluno.IDPAISNASCIMENTO = linhaStudents.IDPAISNASC;
                else
                    drCadastroAluno.SetIDPAISNASCIMENTONull();

                if (!linhaStudents.IsESTADOCIVILNull())
                {
                    drCadastroAluno.ESTADOCIVIL = linhaStudents.ESTADOCIVIL;
                }
                else
                {
                    drCadastroAluno.SetESTADOCIVILNull();
                }
                if (!linhaStudents.IsGRAUINSTRUCAONull())
                {
                    drCadastroAluno.GRAUINSTRUCAO = linhaStudents.GRAUINSTRUCAO;
                }
                else
                {
                    drCadastroAluno.SetGRAUINSTRUCAONull();
                }
                drCadastroAluno.IDALUNO = 0;
                // CODCARTAO, CODUSUARIO and CODESCOLA carry the source keys. SITUACAO comes from
                // the card status, not from a fixed value.
                drCadastroAluno.CODCARTAO = linhaStudents.CODCARTAO;
                drCadastroAluno.IDLOCAL = 0;
                drCadastroAluno.IDINTEGRACAOUSUARIO = linhaStudents.CODUSUARIO;
                drCadastroAluno.IDINTEGRACAOPROVIDER = linhaStudents.CODESCOLA;
                drCadastroAluno.SITUACAO = linhaStudents.STATUSCARTAO;
                dtCadastroAluno.AddESCALUNOCARTAORow(drCadastroAluno);

                //GRAVA OS DADOS NO BANCO
                retorno = escAlunoCartao.Gravar(dtCadastroAluno[0], cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                transaction.Commit();

                return true;
            }
            catch (Exception ex)
            {
                // The log detail names the user, school and card, so the failing row can be found.
                transaction.Rollback();
                string aux = "IdUsuario: " + linhaStudents.CODUSUARIO.ToString() + " | Nome Usuário: " + linhaStudents.NOMEUSUARIO + " | IDProvider: " + linhaStudents.CODESCOLA.ToString() + " | Nome Provider: " + linhaStudents.NOMEESCOLA + " | Cartão: " + linhaStudents.CODCARTAO;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 3, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarEscAlunoCartao", ex.Message, aux, connectionStringVTMANAGER);
                return false;
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Adds to the student's stored person every address type found in the source user record
        /// but missing here; existing types are left unchanged. It works like
        /// SincronizarEscLocalEndereco, with three differences. The residential type is marked
        /// principal. An address without UF or city takes the configured defaults. A failure is
        /// rolled back and logged but not rethrown.
        /// </summary>
        private void SincronizarEnderecoUsuario(DsESCALUNOCARTAO.STUDENTS_CONSULTARow linhaStudents, OracleConnection cnx, decimal idPessoa)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                PESSOAENDERECO pessoaEndereco = new PESSOAENDERECO();

                DsPESSOAENDERECO.USER_ENDERECODataTable dtUserEndereco = new DsPESSOAENDERECO.USER_ENDERECODataTable();
                dtUserEndereco = pessoaEndereco.GetEnderecoUsuario(linhaStudents.CODUSUARIO.ToString(), connectionStringPRODATA, "1");

                DsPESSOAENDERECO.PESSOAENDERECODataTable dtPessoaEndereco = new DsPESSOAENDERECO.PESSOAENDERECODataTable();
                dtPessoaEndereco = pessoaEndereco.GetPessoaEndereco(idPessoa.ToString(), null, connectionStringVTMANAGER);

                if (dtUserEndereco.Rows.Count > 0)
                {
                    MUNICIPIO municipio = new MUNICIPIO();

                    string ufPadrao = Convert.ToString(config.AppSettings.Settings["ufPadrao"].Value);
                    string nomeMunicipioPadrao = Convert.ToString(config.AppSettings.Settings["nomeMunicipioPadrao"].Value);
                    decimal idMunicipioPadrao = Convert.ToDecimal(Convert.ToString(config.AppSettings.Settings["idMunicipioPadrao"].Value));
                    decimal idPaisPatria = Convert.ToDecimal(Convert.ToString(config.AppSettings.Settings["idPaisPatria"].Value));

                    foreach (DsPESSOAENDERECO.USER_ENDERECORow linhaUserEndereco in dtUserEndereco)
                    {
                        //PEGA O ENDEREÇO DE ACORDO COM O TIPO DE ENDEREÇO DA PRODATA (CONVERTE)
                        decimal tipo = pessoaEndereco.GetTipoEnderecoDePRODATAParaVTManager(Convert.ToInt32(linhaUserEndereco.IDTIPOENDERECO.ToString()));
                        DsPESSOAENDERECO.PESSOAENDERECORow linhaPessoaEndereco = dtPessoaEndereco.FindByIDPESSOATIPO(idPessoa, tipo);

                        if (linhaPessoaEndereco == null)
                        {
                            linhaPessoaEndereco = dtPessoaEndereco.NewPESSOAENDERECORow();
                            linhaPessoaEndereco.IDPESSOA = idPessoa;
                            linhaPessoaEndereco.IDPESSOAENDERECO = 0;
                            if (!linhaUserEndereco.IsLOGRADOURONull()) linhaPessoaEndereco.LOGRADOURO = linhaUserEndereco.LOGRADOURO; else linhaPessoaEndereco.LOGRADOURO = "ND";
                            if (!linhaUserEndereco.IsNUMERONull()) linhaPessoaEndereco.NUMERO = linhaUserEndereco.NUMERO.ToUpper(); else linhaPessoaEndereco.SetNUMERONull();
                            if (!linhaUserEndereco.IsBAIRRONull()) linhaPessoaEndereco.BAIRRO = linhaUserEndereco.BAIRRO.ToUpper(); else linhaPessoaEndereco.SetBAIRRONull();
                            if (!linhaUserEndereco.IsCOMPLEMENTONull()) linhaPessoaEndereco.COMPLEMENTO = linhaUserEndereco.COMPLEMENTO.ToUpper(); else linhaPessoaEndereco.SetCOMPLEMENTONull();
                            if (!linhaUserEndereco.IsCEPNull())
                            {
                                if (linhaUserEndereco.CEP.Length == 8)
                                {
                                    linhaPessoaEndereco.CEP = linhaUserEndereco.CEP.Substring(0, 5) + '-' + linhaUserEndereco.CEP.Substring(5, 3);
                                }
                                else
                                {
                                    linhaPessoaEndereco.CEP = linhaUserEndereco.CEP;
                                }
                            }
                            else
                            {
                                linhaPessoaEndereco.SetCEPNull();
                            }
                            linhaPessoaEndereco.SITUACAO = 1;
                            // PRINCIPAL is 1 only for the type equal to
                            // DomTipoEndereco.Residencial.
                            linhaPessoaEndereco.PRINCIPAL = (tipo == (decimal)Classes.Dominio.DomTipoEndereco.Residencial.GetHashCode()) ? 1 : 0;
                            linhaPessoaEndereco.TIPO = tipo;
                            // UF and city must both be present for the lookup. If either is null,
                            // the address gets the configured default UF, municipality and
                            // country.
                            if (!linhaUserEndereco.IsUFNull() && !linhaUserEndereco.IsCIDADENull())
                            {
                                if (linhaUserEndereco.UF == ufPadrao && linhaUserEndereco.CIDADE == nomeMunicipioPadrao)
                                {
                                    linhaPessoaEndereco.UF = ufPadrao.ToUpper();
                                    linhaPessoaEndereco.IDMUNICIPIO = idMunicipioPadrao;
                                    linhaPessoaEndereco.IDPAIS = idPaisPatria;
                                }
                                else
                                {
                                    //PEGA O ID DO MUNICIPIO DE VTMANAGER REFERENTE A CIDADE DA PRODATA
                                    DsMUNICIPIO.MUNICIPIODataTable dtMunicipio = municipio.GetMunicipio(null, linhaUserEndereco.CIDADE, null, linhaUserEndereco.UF, null, null, connectionStringVTMANAGER);

                                    if (dtMunicipio != null && dtMunicipio.Rows.Count > 0)
                                    {
                                        linhaPessoaEndereco.UF = dtMunicipio[0].UF.ToUpper();
                                        linhaPessoaEndereco.IDMUNICIPIO = dtMunicipio[0].IDMUNICIPIO;
                                        linhaPessoaEndereco.IDPAIS = dtMunicipio[0].IDPAIS;
                                    }
                                    else
                                    {
                                        throw new Exception("Ocorreu um Erro na Sincronização do Endereço do Usuário [" + linhaStudents.CODUSUARIO.ToString() + "] - [" + linhaStudents.NOMEUSUARIO + "]. Motivo: O Município [" + linhaUserEndereco.CIDADE + " ] não está cadastrado na base de dados do VT Manager.");
                                    }
                                }
                            }
                            else
                            {
                                linhaPessoaEndereco.UF = ufPadrao.ToUpper();
                                linhaPessoaEndereco.IDMUNICIPIO = idMunicipioPadrao;
                                linhaPessoaEndereco.IDPAIS = idPaisPatria;
                            }
                            dtPessoaEndereco.AddPESSOAENDERECORow(linhaPessoaEndereco);
                        }
                    }
                }

                if (dtPessoaEndereco.GetChanges() != null)
                {
                    pessoaEndereco.AtualizarPessoaEndereco(dtPessoaEndereco.GetChanges(), cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                // Logged without rethrowing, so the phone and e-mail steps and the later students
                // still run.
                transaction.Rollback();
                string aux = "IdUsuario: " + linhaStudents.CODUSUARIO.ToString() + " | Nome Usuário: " + linhaStudents.NOMEUSUARIO + " | IDProvider: " + linhaStudents.CODESCOLA.ToString() + " | Nome Provider: " + linhaStudents.NOMEESCOLA + " | Cartão: " + linhaStudents.CODCARTAO;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarEnderecoUsuario", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Student counterpart of SincronizarEscLocalTelefone. It adds the numbers from the source
        /// user record that are not already stored under the same mapped type, and logs failures
        /// without rethrowing.
        /// </summary>
        private void SincronizarTelefoneUsuario(DsESCALUNOCARTAO.STUDENTS_CONSULTARow linhaStudents, OracleConnection cnx, decimal idPessoa)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                PESSOATELEFONE pessoaTelefone = new PESSOATELEFONE();

                DsPESSOATELEFONE.USER_FONEDataTable dtUserFone = new DsPESSOATELEFONE.USER_FONEDataTable();
                dtUserFone = pessoaTelefone.GetTelefoneUsuario(linhaStudents.CODUSUARIO.ToString(), connectionStringPRODATA);

                DsPESSOATELEFONE.PESSOATELEFONEDataTable dtPessoaFone = new DsPESSOATELEFONE.PESSOATELEFONEDataTable();
                dtPessoaFone = pessoaTelefone.GetPessoaTelefone(idPessoa.ToString(), null, connectionStringVTMANAGER);

                if (dtUserFone.Rows.Count > 0)
                {
                    foreach (DsPESSOATELEFONE.USER_FONERow linhaUserFone in dtUserFone)
                    {
                        //PEGA O TELEFONE DE ACORDO COM O TIPO DE TELEFONE DA PRODATA (CONVERTE)
                        // A 10-digit phone is stored formatted as area code plus 4+4 digits, so
                        // "1133334444" becomes "(11) 3333-4444"; the lookup uses that stored form.
                        string telefoneGravado = (linhaUserFone.TELEFONE.Length == 10) ? string.Format("({0}) {1}-{2}", linhaUserFone.TELEFONE.Substring(0, 2), linhaUserFone.TELEFONE.Substring(2, 4), linhaUserFone.TELEFONE.Substring(6, 4)) : linhaUserFone.TELEFONE;
                        DsPESSOATELEFONE.PESSOATELEFONERow linhaPessoaFone = dtPessoaFone.FindByIDPESSOATELEFONETIPO(idPessoa, telefoneGravado, pessoaTelefone.GetTipoTelefoneDeProdataParaVTManager(Convert.ToInt32(linhaUserFone.TIPO)));

                        if (linhaPessoaFone == null)
                        {
                            linhaPessoaFone = dtPessoaFone.NewPESSOATELEFONERow();
                            linhaPessoaFone.IDPESSOA = idPessoa;
                            linhaPessoaFone.IDPESSOATELEFONE = 0;
                            linhaPessoaFone.SetIDPESSOAENDERECONull();
                            linhaPessoaFone.SITUACAO = 1;
                            linhaPessoaFone.TIPO = pessoaTelefone.GetTipoTelefoneDeProdataParaVTManager(Convert.ToInt32(linhaUserFone.TIPO));
                            linhaPessoaFone.TELEFONE = telefoneGravado;

                            dtPessoaFone.AddPESSOATELEFONERow(linhaPessoaFone);
                        }
                    }
                }
                if (dtPessoaFone.GetChanges() != null)
                {
                    pessoaTelefone.AtualizarPessoaTelefone(dtPessoaFone.GetChanges(), cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                string aux = "IdUsuario: " + linhaStudents.CODUSUARIO.ToString() + " | Nome Usuário: " + linhaStudents.NOMEUSUARIO + " | IDProvider: " + linhaStudents.CODESCOLA.ToString() + " | Nome Provider: " + linhaStudents.NOMEESCOLA + " | Cartão: " + linhaStudents.CODCARTAO;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarTelefoneUsuario", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Student counterpart of SincronizarEscLocalMail. It adds lower-cased e-mails from the
        /// source user record that the person lacks, with TIPO 2 and PRINCIPAL 0.
        /// </summary>
        private void SincronizarMailUsuario(DsESCALUNOCARTAO.STUDENTS_CONSULTARow linhaStudents, OracleConnection cnx, decimal idPessoa)
        {
            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                PESSOAENDERECOELETRONICO pessoaEnderecoEletronico = new PESSOAENDERECOELETRONICO();

                DsPESSOAENDERECOELETRONICO.USER_EMAILDataTable dtUserEmail= new DsPESSOAENDERECOELETRONICO.USER_EMAILDataTable();
                dtUserEmail = pessoaEnderecoEletronico.GetEmailUsuario(linhaStudents.CODUSUARIO.ToString(), connectionStringPRODATA);

                DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable dtPessoaEmail = new DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable();
                dtPessoaEmail = pessoaEnderecoEletronico.GetPessoaEnderecoEletronico(idPessoa.ToString(), null, connectionStringVTMANAGER);

                if (dtUserEmail.Rows.Count > 0)
                {
                    foreach (DsPESSOAENDERECOELETRONICO.USER_EMAILRow linhaUserEmail in dtUserEmail)
                    {
                        DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICORow linhaPessoaEmail = dtPessoaEmail.FindByIDPESSOADESCRICAO(idPessoa, linhaUserEmail.DESCRICAO.ToLower());

                        if (linhaPessoaEmail == null)
                        {
                            linhaPessoaEmail = dtPessoaEmail.NewPESSOAENDERECOELETRONICORow();
                            linhaPessoaEmail.IDPESSOA = idPessoa;
                            linhaPessoaEmail.IDPESSOAENDERECOELETRONICO = 0;
                            linhaPessoaEmail.SITUACAO = 1;
                            linhaPessoaEmail.TIPO = 2;
                            linhaPessoaEmail.PRINCIPAL = 0;
                            linhaPessoaEmail.DESCRICAO = linhaUserEmail.DESCRICAO.ToLower();
                            dtPessoaEmail.AddPESSOAENDERECOELETRONICORow(linhaPessoaEmail);
                        }
                    }
                }
                if (dtPessoaEmail.GetChanges() != null)
                {
                    pessoaEnderecoEletronico.AtualizarPessoaEnderecoTelefone(dtPessoaEmail.GetChanges(), cnx, transaction, idEmpresa, idUsuario, "SN", this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name);
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                string aux = "IdUsuario: " + linhaStudents.CODUSUARIO.ToString() + " | Nome Usuário: " + linhaStudents.NOMEUSUARIO + " | IDProvider: " + linhaStudents.CODESCOLA.ToString() + " | Nome Provider: " + linhaStudents.NOMEESCOLA + " | Cartão: " + linhaStudents.CODCARTAO;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarMailUsuario", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }

        /// <summary>
        /// Same as SetDataUltimaSincronizacaoEscLocal, for the dataHoraUltimaSincronizacaoUsers
        /// key. Besides the Users phase, SincronizarUsers and the three Users contact helpers call
        /// it when they fail.
        /// </summary>
        private void SetDataUltimaSincronizacaoUsers(DateTime data)
        {
            System.Configuration.Configuration configuracao = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);
            AppSettingsSection sessaoAppSettings = configuracao.AppSettings;

            try
            {
                if (sessaoAppSettings != null)
                {
                    if (!sessaoAppSettings.IsReadOnly() && !sessaoAppSettings.SectionInformation.IsLocked)
                    {
                        sessaoAppSettings.Settings["dataHoraUltimaSincronizacaoUsers"].Value = Convert.ToString(data);
                        configuracao.Save(System.Configuration.ConfigurationSaveMode.Modified);
                        ConfigurationManager.RefreshSection("AppSettings");
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + " " + ex.StackTrace);
            }
        }

        /// <summary>
        /// Weekday gate for the Users phase. It follows the same rules as PodeSincronizarEscLocal,
        /// using diasSemanaSincronizacaoUsers.
        /// </summary>
        private bool PodeSincronizarUsers()
        {
            try
            {
                int diaAtual = GetDiaAtual(DateTime.Today.DayOfWeek.ToString());
                string[] diasPesquisa = diasSemanaSincronizacaoUsers.Split(';');

                foreach (string diaPesquisa in diasPesquisa)
                {
                    int dia = Convert.ToInt16(diaPesquisa);
                    if (diaAtual == dia)
                        return true;
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Pushes one stored student and card to the connectionStringPRODATA database in a single
        /// transaction. It writes user fields, CPF and RG documents, and enrollment data with a
        /// recharge quota for half-fare designs. Full-free cards also get card activation, weekly
        /// hour rules and daily credit limits. The design is the two characters at index 3 of
        /// CODCARTAO and the serial the eight at index 6. Any failure rolls everything back, writes
        /// back the Users timestamp and is logged.
        /// </summary>
        private void SincronizarUsers(DsESCALUNOCARTAO.ESCALUNOCARTAORow drAlunoCartao, OracleConnection cnx, ESCALUNOCARTAO escAlunoCartao)
        {
            int seqDoc = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                DateTime dataHoraAtual = DateTime.Now;

                /* INÍCIO Atualiza User no PRODATA */
                ESCTURMA escTurma = new ESCTURMA();

                DsESCALUNOCARTAOTableAdapters.USERSTableAdapter userTableAdapter = new DsESCALUNOCARTAOTableAdapters.USERSTableAdapter();
                userTableAdapter.Connection = cnx;
                userTableAdapter.Transaction = transaction;
                // The user is found by IDINTEGRACAOUSUARIO. Name, sex and father's name are
                // upper-cased, the mother's name is sent as stored, and the status is set to "A".
                userTableAdapter.Update(drAlunoCartao.NOMEPESSOA.ToUpper(), drAlunoCartao.SEXO.ToUpper(), drAlunoCartao.DATANASCIMENTO, drAlunoCartao.NOMEMAE, (drAlunoCartao.IsNOMEPAINull()) ? null : drAlunoCartao.NOMEPAI.ToUpper(), "A", dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));
                /* FINAL Atualiza User */

                /* INÍCIO Inclui CPF do USER */
                if (!drAlunoCartao.IsCPFNull())
                {
                    DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter userDocumentTableAdapter = new DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter();
                    userDocumentTableAdapter.Connection = cnx;
                    userDocumentTableAdapter.Transaction = transaction;

                    DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter userDocumentTableAdapter2 = new DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter();
                    userDocumentTableAdapter2.Connection = cnx;
                    userDocumentTableAdapter2.Transaction = transaction;

                    //INATIVA CPF JA CADASTRADO E INCLUI NOVO
                    userDocumentTableAdapter.InativaDocByProviderAndTipo(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO), idTipoDocCPF);
                    //PEGA PROXIMA SEQ DOCUMENTO DO USER
                    decimal? seq = userDocumentTableAdapter2.GetUltimaSeqDocByProvider(Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));
                    // Same numbering as for school documents: the user's highest sequence plus
                    // one, shared by CPF and RG within the transaction. With a highest number of
                    // 2, the CPF gets 3 and the RG 4.
                    if (seq == null)
                        seq = seqDoc;
                    else
                        seq = seq + seqDoc;

                    // Punctuation is stripped as for the CNPJ. This Insert takes the document type
                    // before the user id, the reverse of the provider document insert.
                    userDocumentTableAdapter.Insert(idTipoDocCPF, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO), seq.Value, drAlunoCartao.CPF.Replace(".", "").Replace("-", "").Replace("/", ""), "A", dataHoraAtual, nomeUsuarioProdata);
                }
                /* FINAL Inclui CPF do USER */

                /* INÍCIO Inclui RG do USER */
                if (!drAlunoCartao.IsRGNUMERONull())
                {
                    DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter userDocumentTableAdapter = new DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter();
                    userDocumentTableAdapter.Connection = cnx;
                    userDocumentTableAdapter.Transaction = transaction;

                    DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter userDocumentTableAdapter2 = new DsESCALUNOCARTAOTableAdapters.USERDOCUMENTSTableAdapter();
                    userDocumentTableAdapter2.Connection = cnx;
                    userDocumentTableAdapter2.Transaction = transaction;

                    //INATIVA RG JA CADASTRADO E INCLUI NOVO
                    userDocumentTableAdapter.InativaDocByProviderAndTipo(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO), idTipoDocRG);
                    //PEGA PROXIMA SEQ DOCUMENTO DO USER
                    decimal? seq = userDocumentTableAdapter2.GetUltimaSeqDocByProvider(Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));
                    if (seq == null)
                        seq = seqDoc;
                    else
                        seq = seq + seqDoc;

                    userDocumentTableAdapter.Insert(idTipoDocRG, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO), seq.Value, drAlunoCartao.RGNUMERO.Replace(".", "").Replace("-", "").Replace("/", ""), "A", dataHoraAtual, nomeUsuarioProdata);
                }
                /* FINAL Inclui RG do USER */

                DsESCALUNOCARTAO.ESCMATRICULADataTable dtMatricula = new DsESCALUNOCARTAO.ESCMATRICULADataTable();
                // Enrollment for this student and card. When none is found, the enrollment and
                // card steps are skipped, and only the user and document writes are committed.
                dtMatricula = escAlunoCartao.GetMatricula(connectionStringVTMANAGER, drAlunoCartao.IDALUNO.ToString(), drAlunoCartao.CODCARTAO);

                if (dtMatricula != null && dtMatricula.Rows.Count > 0)
                {
                    string auxGrau = string.Empty;
                    string auxNomeSerie = string.Empty;

                    // Grade text depends on the level. IDNIVEL 1 and 2 get fixed labels, with the
                    // series name cut to its first 4 characters. Any other level puts the series
                    // description, cut to 10 characters, in the grade and leaves the series name
                    // empty.
                    if (dtMatricula[0].IDNIVEL == 1)
                    {
                        auxGrau = "ENS. FUND.";
                        auxNomeSerie = (dtMatricula[0].DESCRICAOSERIE.Length > 4) ? dtMatricula[0].DESCRICAOSERIE.Substring(0, 4) : dtMatricula[0].DESCRICAOSERIE;
                    }
                    else if (dtMatricula[0].IDNIVEL == 2)
                    {
                        auxGrau = "ENS. MEDIO";
                        auxNomeSerie = (dtMatricula[0].DESCRICAOSERIE.Length > 4) ? dtMatricula[0].DESCRICAOSERIE.Substring(0, 4) : dtMatricula[0].DESCRICAOSERIE;
                    }
                    else if (dtMatricula[0].IDNIVEL == 3)
                    {
                        auxGrau = (dtMatricula[0].DESCRICAOSERIE.Length > 10) ? dtMatricula[0].DESCRICAOSERIE.Substring(0, 10) : dtMatricula[0].DESCRICAOSERIE;
                    }
                    else if (dtMatricula[0].IDNIVEL == 4)
                    {
                        auxGrau = (dtMatricula[0].DESCRICAOSERIE.Length > 10) ? dtMatricula[0].DESCRICAOSERIE.Substring(0, 10) : dtMatricula[0].DESCRICAOSERIE;
                    }
                    else
                    {
                        auxGrau = (dtMatricula[0].DESCRICAOSERIE.Length > 10) ? dtMatricula[0].DESCRICAOSERIE.Substring(0, 10) : dtMatricula[0].DESCRICAOSERIE;
                    }

                    // Only cards whose design matches idDesign50Gratuito or idDesign50GratuitoSA
                    // get a quota; for all other cards idContasRecarga stays null.
                    decimal? idContasRecarga = null;
                    if (idDesign50Gratuito == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)) || idDesign50GratuitoSA == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)))
                    {
                        // The monthly cost is the class's monthly trip count times the per-trip
                        // fare of the card's design.
                        decimal aux_quantidadePassagensMensal = escTurma.GetQtdePassagemMesByTurma(connectionStringVTMANAGER, dtMatricula[0].IDTURMA);
                        decimal aux_valorCota = 0;

                        if (idDesign50Gratuito == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)))
                        {
                            aux_valorCota = aux_quantidadePassagensMensal * valorTarifa50Gratuito;
                        }
                        else
                        {
                            aux_valorCota = aux_quantidadePassagensMensal * valorTarifa50GratuitoSA;
                        }

                        DataRow[] rowAux = null;
                        if (idDesign50Gratuito == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)))
                        {
                            // Picks the cheapest quota that covers the month: rows with QTDE > 0
                            // and VALOR at least the cost, sorted by VALOR in ascending order,
                            // first row taken. With 44 trips at 2.50 the cost is 110, so between
                            // rows priced 75 and 150 the 150 row is chosen.
                            rowAux = tabelaCotaRecarga50Gratuito.Select("QTDE > 0 AND VALOR >= '" + aux_valorCota.ToString() + "'", "VALOR");
                        }
                        else
                        {
                            rowAux = tabelaCotaRecarga50GratuitoSA.Select("QTDE > 0 AND VALOR >= '" + aux_valorCota.ToString() + "'", "VALOR");
                        }

                        if (rowAux != null && rowAux.Length != 0)
                        {
                            idContasRecarga = Convert.ToDecimal(rowAux[0]["IDCOTA"]);
                        }
                        else
                        {
                            // When no quota is large enough, the row with QTDE = 60 is used. If
                            // that row does not exist either, idContasRecarga stays null.
                            if (idDesign50Gratuito == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)))
                            {
                                rowAux = tabelaCotaRecarga50Gratuito.Select("QTDE = 60");
                            }
                            else
                            {
                                rowAux = tabelaCotaRecarga50GratuitoSA.Select("QTDE = 60");
                            }
                            if (rowAux != null && rowAux.Length != 0)
                            {
                                idContasRecarga = Convert.ToDecimal(rowAux[0]["IDCOTA"]);
                            }
                        }
                    }

                    decimal nivel;
                    // nivel is 1 for the full-free design, 2 for idDesign50Gratuito and 3 for
                    // every other design, idDesign50GratuitoSA included.
                    if (idDesign100Gratuito == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)))
                    {
                        nivel = 1;
                    }
                    else if (idDesign50Gratuito == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)))
                    {
                        nivel = 2;
                    }
                    else
                    {
                        nivel = 3;
                    }

                    DsESCALUNOCARTAOTableAdapters.STUDENTSTableAdapter studentsTableAdapter = new DsESCALUNOCARTAOTableAdapters.STUDENTSTableAdapter();
                    studentsTableAdapter.Connection = cnx;
                    studentsTableAdapter.Transaction = transaction;
                    // Dates are whole days. The start and record dates are today at midnight. The
                    // end date is the last day of December of the current year when the enrollment
                    // matches DomSituacaoMatricula.Ativo, and today otherwise.
                    studentsTableAdapter.AtualizaStudentsByUser(Convert.ToDecimal(dtMatricula[0].IDINTEGRACAOPROVIDER), auxGrau, dtMatricula[0].CODMATRICULA, new DateTime(dataHoraAtual.Year, dataHoraAtual.Month, dataHoraAtual.Day), (dtMatricula[0].SITUACAOMATRICULA == (decimal)Classes.Dominio.DomSituacaoMatricula.Ativo.GetHashCode()) ? new DateTime(dataHoraAtual.Year, 12, DateTime.DaysInMonth(dataHoraAtual.Year, 12)) : new DateTime(dataHoraAtual.Year, dataHoraAtual.Month, dataHoraAtual.Day), auxNomeSerie, new DateTime(dataHoraAtual.Year, dataHoraAtual.Month, dataHoraAtual.Day), "A", dataHoraAtual, nomeUsuarioProdata, nivel, drAlunoCartao.IDINTEGRACAOUSUARIO, idContasRecarga);

                    // Only the full-free design gets card activation, hour rules and daily
                    // credits.
                    if (idDesign100Gratuito == Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(3, 2)))
                    {
                        DsESCALUNOCARTAO.CARDSDataTable dtCard = new DsESCALUNOCARTAO.CARDSDataTable();
                        DsESCALUNOCARTAOTableAdapters.CARDSTableAdapter cardTableAdapter = new DsESCALUNOCARTAOTableAdapters.CARDSTableAdapter();
                        cardTableAdapter.Connection = cnx;
                        cardTableAdapter.Transaction = transaction;
                        // The card is looked up by design id and by the eight-character serial at
                        // index 6 of CODCARTAO, converted to decimal. If no card is found, the
                        // rule steps are skipped.
                        dtCard = cardTableAdapter.GetCardByCartao(idDesign100Gratuito, Convert.ToDecimal(drAlunoCartao.CODCARTAO.Substring(6, 8)));

                        if (dtCard != null && dtCard.Rows.Count > 0)
                        {
                            //ATIVA O CARTÃO
                            cardTableAdapter.Update("U", dataHoraAtual, nomeUsuarioProdata, dtCard[0].ISS_ID, dtCard[0].CD_ID, dtCard[0].CRD_SNR);

                            //ATIVA O CARTÃO PARA O ESCOLAR
                            DsESCALUNOCARTAO.CARDSXUSERSXAPPLICATIONSDataTable dtCardUserApp = new DsESCALUNOCARTAO.CARDSXUSERSXAPPLICATIONSDataTable();
                            DsESCALUNOCARTAOTableAdapters.CARDSXUSERSXAPPLICATIONSTableAdapter cardUserAppTableAdapter = new DsESCALUNOCARTAOTableAdapters.CARDSXUSERSXAPPLICATIONSTableAdapter();
                            cardUserAppTableAdapter.Connection = cnx;
                            cardUserAppTableAdapter.Transaction = transaction;
                            // The link between card, user and idAppEscolar100Gratuito. When it is
                            // missing, neither that link's update nor the schedule steps run, but
                            // the card update above is kept.
                            dtCardUserApp = cardUserAppTableAdapter.GetCardUserApplicationByCartaoAndAplicacaoAndUsuario(idAppEscolar100Gratuito, dtCard[0].CRD_SNR, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));

                            if (dtCardUserApp != null && dtCardUserApp.Rows.Count > 0)
                            {
                                //ATIVA O CARTÃO PARA O ESCOLAR
                                cardUserAppTableAdapter.Update("U", dataHoraAtual, nomeUsuarioProdata, dtCardUserApp[0].ISS_ID, dtCardUserApp[0].CD_ID, dtCardUserApp[0].CRD_SNR, dtCardUserApp[0].USR_ID, dtCardUserApp[0].CI_ID, dtCardUserApp[0].APP_ISS_ID,
                                                                                 dtCardUserApp[0].APP_ID, dtCardUserApp[0].CIAPP_SEQNBR);

                                // Weekly schedule of the enrolled class. Only its first row is
                                // used, with one flag per weekday in each of the _MAT, _VES and
                                // _NOT columns.
                                DsESCTURMA.ESCTURMAHORDataTable dtTurmaHorario = new DsESCTURMA.ESCTURMAHORDataTable();
                                dtTurmaHorario = escTurma.GetTurmaHorario(connectionStringVTMANAGER, dtMatricula[0].IDTURMA.ToString());

                                if (dtTurmaHorario != null && dtTurmaHorario.Rows.Count > 0)
                                {
                                    decimal? seqRegrasImagemInfo = null;
                                    decimal? seqRegrasCartaoInfo = null;
                                    // Both sequence holders start null and are passed by ref
                                    // through all seven days, so the last sequence is queried once
                                    // and then carried forward. Days 0 to 6 run from Sunday to
                                    // Saturday.
                                    DsESCTURMA.ESCTURMAHORRow linhaTurma = dtTurmaHorario[0];

                                    //DOMINGO
                                    LiberaBloqueiaHorario(dtCardUserApp[0], 0, linhaTurma.DOM_MAT == 1, linhaTurma.DOM_VES == 1, linhaTurma.DOM_NOT == 1, ref seqRegrasImagemInfo, ref seqRegrasCartaoInfo, cnx, transaction);
                                    //SEGUNDA-FEIRA
                                    LiberaBloqueiaHorario(dtCardUserApp[0], 1, linhaTurma.SEG_MAT == 1, linhaTurma.SEG_VES == 1, linhaTurma.SEG_NOT == 1, ref seqRegrasImagemInfo, ref seqRegrasCartaoInfo, cnx, transaction);
                                    //TERÇA-FEIRA
                                    LiberaBloqueiaHorario(dtCardUserApp[0], 2, linhaTurma.TER_MAT == 1, linhaTurma.TER_VES == 1, linhaTurma.TER_NOT == 1, ref seqRegrasImagemInfo, ref seqRegrasCartaoInfo, cnx, transaction);
                                    //QUARTA-FEIRA
                                    LiberaBloqueiaHorario(dtCardUserApp[0], 3, linhaTurma.QUA_MAT == 1, linhaTurma.QUA_VES == 1, linhaTurma.QUA_NOT == 1, ref seqRegrasImagemInfo, ref seqRegrasCartaoInfo, cnx, transaction);
                                    //QUINTA-FEIRA
                                    LiberaBloqueiaHorario(dtCardUserApp[0], 4, linhaTurma.QUI_MAT == 1, linhaTurma.QUI_VES == 1, linhaTurma.QUI_NOT == 1, ref seqRegrasImagemInfo, ref seqRegrasCartaoInfo, cnx, transaction);
                                    //SEXTA-FEIRA
                                    LiberaBloqueiaHorario(dtCardUserApp[0], 5, linhaTurma.SEX_MAT == 1, linhaTurma.SEX_VES == 1, linhaTurma.SEX_NOT == 1, ref seqRegrasImagemInfo, ref seqRegrasCartaoInfo, cnx, transaction);
                                    //SÁBADO
                                    LiberaBloqueiaHorario(dtCardUserApp[0], 6, linhaTurma.SAB_MAT == 1, linhaTurma.SAB_VES == 1, linhaTurma.SAB_NOT == 1, ref seqRegrasImagemInfo, ref seqRegrasCartaoInfo, cnx, transaction);

                                    // Separate sequence holders for the daily credit rows, carried
                                    // across the seven ControlaCreditoDia calls in the same way.
                                    decimal? seqImageCreditUsageInfo = null;
                                    decimal? seqCardCreditUsageInfo = null;

                                    ControlaCreditoDia(dtCardUserApp[0], 0, linhaTurma.DOM_MAT == 1, linhaTurma.DOM_VES == 1, linhaTurma.DOM_NOT == 1, ref seqImageCreditUsageInfo, ref seqCardCreditUsageInfo, cnx, transaction);
                                    ControlaCreditoDia(dtCardUserApp[0], 1, linhaTurma.SEG_MAT == 1, linhaTurma.SEG_VES == 1, linhaTurma.SEG_NOT == 1, ref seqImageCreditUsageInfo, ref seqCardCreditUsageInfo, cnx, transaction);
                                    ControlaCreditoDia(dtCardUserApp[0], 2, linhaTurma.TER_MAT == 1, linhaTurma.TER_VES == 1, linhaTurma.TER_NOT == 1, ref seqImageCreditUsageInfo, ref seqCardCreditUsageInfo, cnx, transaction);
                                    ControlaCreditoDia(dtCardUserApp[0], 3, linhaTurma.QUA_MAT == 1, linhaTurma.QUA_VES == 1, linhaTurma.QUA_NOT == 1, ref seqImageCreditUsageInfo, ref seqCardCreditUsageInfo, cnx, transaction);
                                    ControlaCreditoDia(dtCardUserApp[0], 4, linhaTurma.QUI_MAT == 1, linhaTurma.QUI_VES == 1, linhaTurma.QUI_NOT == 1, ref seqImageCreditUsageInfo, ref seqCardCreditUsageInfo, cnx, transaction);
                                    ControlaCreditoDia(dtCardUserApp[0], 5, linhaTurma.SEX_MAT == 1, linhaTurma.SEX_VES == 1, linhaTurma.SEX_NOT == 1, ref seqImageCreditUsageInfo, ref seqCardCreditUsageInfo, cnx, transaction);
                                    ControlaCreditoDia(dtCardUserApp[0], 6, linhaTurma.SAB_MAT == 1, linhaTurma.SAB_VES == 1, linhaTurma.SAB_NOT == 1, ref seqImageCreditUsageInfo, ref seqCardCreditUsageInfo, cnx, transaction);
                                }
                            }
                        }
                    }
                }

                transaction.Commit();
            }
            catch (Exception ex)
            {
                // Rolls back the user, documents, enrollment and card rules together, then writes
                // the loaded Users timestamp back to config.
                transaction.Rollback();
                SetDataUltimaSincronizacaoUsers(dataHoraUltimaSincronizacaoUsers);

                string aux = "IdUsuario: " + drAlunoCartao.IDINTEGRACAOUSUARIO.ToString() + " | Nome Usuário: " + drAlunoCartao.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarUsers", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }

        /// <summary>
        /// Sets the hour rules of one weekday for one card link. It builds the list of allowed
        /// hours from the three shift flags. Then, for each hour from 0 to 23, it updates or
        /// inserts a rule in the image-level table (CARDIMAGESXAPPSXSCHEDULERESTR) and in the
        /// card-level table (CARDSXAPPSXSCHEDULERESTR). It runs inside the caller's transaction and
        /// rethrows failures.
        /// </summary>
        private void LiberaBloqueiaHorario(DsESCALUNOCARTAO.CARDSXUSERSXAPPLICATIONSRow drCartaoUserAppAtual, int diaSemana, bool Mat, bool Ves, bool Not, ref decimal? seqImageRestr, ref decimal? seqUserAppRestr, OracleConnection cnx, OracleTransaction tran)
        {
            int seqRegrasImagemInfo = 1;

            try
            {
                DateTime dataHoraAtual = DateTime.Now;

                // Mat adds hours 4–14, Ves adds 10–19 and Not adds 16–23 plus 0 and 1; hours
                // already in the list are not added twice. With only Ves set, the list is 10–19.
                // With all three set, it covers 4–23, 0 and 1, which leaves hours 2 and 3 blocked.
                List<int?> horasLiberarRegrasHorario = new List<int?>();
                if (Mat)
                {
                    horasLiberarRegrasHorario.Add(4);
                    horasLiberarRegrasHorario.Add(5);
                    horasLiberarRegrasHorario.Add(6);
                    horasLiberarRegrasHorario.Add(7);
                    horasLiberarRegrasHorario.Add(8);
                    horasLiberarRegrasHorario.Add(9);
                    horasLiberarRegrasHorario.Add(10);
                    horasLiberarRegrasHorario.Add(11);
                    horasLiberarRegrasHorario.Add(12);
                    horasLiberarRegrasHorario.Add(13);
                    horasLiberarRegrasHorario.Add(14);
                }
                if (Ves)
                {
                    // List<int?>.Find returns null when no element matches, so these checks add an
                    // hour only when an earlier flag has not already added it.
                    if (horasLiberarRegrasHorario.Find(item => item == 10) == null) horasLiberarRegrasHorario.Add(10);
                    if (horasLiberarRegrasHorario.Find(item => item == 11) == null) horasLiberarRegrasHorario.Add(11);
                    if (horasLiberarRegrasHorario.Find(item => item == 12) == null) horasLiberarRegrasHorario.Add(12);
                    if (horasLiberarRegrasHorario.Find(item => item == 13) == null) horasLiberarRegrasHorario.Add(13);
                    if (horasLiberarRegrasHorario.Find(item => item == 14) == null) horasLiberarRegrasHorario.Add(14);
                    if (horasLiberarRegrasHorario.Find(item => item == 15) == null) horasLiberarRegrasHorario.Add(15);
                    horasLiberarRegrasHorario.Add(16);
                    horasLiberarRegrasHorario.Add(17);
                    horasLiberarRegrasHorario.Add(18);
                    horasLiberarRegrasHorario.Add(19);
                }
                if (Not)
                {
                    if (horasLiberarRegrasHorario.Find(item => item == 16) == null) horasLiberarRegrasHorario.Add(16);
                    if (horasLiberarRegrasHorario.Find(item => item == 17) == null) horasLiberarRegrasHorario.Add(17);
                    if (horasLiberarRegrasHorario.Find(item => item == 18) == null) horasLiberarRegrasHorario.Add(18);
                    if (horasLiberarRegrasHorario.Find(item => item == 19) == null) horasLiberarRegrasHorario.Add(19);
                    if (horasLiberarRegrasHorario.Find(item => item == 20) == null) horasLiberarRegrasHorario.Add(20);
                    horasLiberarRegrasHorario.Add(21);
                    horasLiberarRegrasHorario.Add(22);
                    horasLiberarRegrasHorario.Add(23);
                    horasLiberarRegrasHorario.Add(0);
                    horasLiberarRegrasHorario.Add(1);
                }

                DsESCALUNOCARTAOTableAdapters.CARDIMAGESXAPPSXSCHEDULERESTRTableAdapter cardImagesAppsSchedTableAdapter = new DsESCALUNOCARTAOTableAdapters.CARDIMAGESXAPPSXSCHEDULERESTRTableAdapter();
                cardImagesAppsSchedTableAdapter.Connection = cnx;
                cardImagesAppsSchedTableAdapter.Transaction = tran;
                DsESCALUNOCARTAO.CARDIMAGESXAPPSXSCHEDULERESTRDataTable dtCardImagesAppsSched = new DsESCALUNOCARTAO.CARDIMAGESXAPPSXSCHEDULERESTRDataTable();
                // Existing image-level rules for this user link; they are filtered later by
                // weekday and hour with DataTable.Select.
                dtCardImagesAppsSched = cardImagesAppsSchedTableAdapter.GetRegraByUsuarioAndAplicacao(drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR);

                DsESCALUNOCARTAOTableAdapters.CARDSXAPPSXSCHEDULERESTRTableAdapter cardsAppsSchedTableAdapter = new DsESCALUNOCARTAOTableAdapters.CARDSXAPPSXSCHEDULERESTRTableAdapter();
                cardsAppsSchedTableAdapter.Connection = cnx;
                cardsAppsSchedTableAdapter.Transaction = tran;
                DsESCALUNOCARTAO.CARDSXAPPSXSCHEDULERESTRDataTable dtCardsAppsSched = new DsESCALUNOCARTAO.CARDSXAPPSXSCHEDULERESTRDataTable();
                dtCardsAppsSched = null;
                dtCardsAppsSched = cardsAppsSchedTableAdapter.GetRegraByCartao(drCartaoUserAppAtual.ISS_ID, drCartaoUserAppAtual.CD_ID, drCartaoUserAppAtual.CRD_SNR, drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR);

                //OBTENDO A ULTIMA SEQ DA TABELA CARDIMAGESXAPPSXSCHEDULERESTR DO USUARIO
                if (seqImageRestr == null)
                {
                    // Queried only while the holder is still null, which means on the first day.
                    // An empty table starts the count at 0, so the first insert uses 1.
                    seqImageRestr = cardImagesAppsSchedTableAdapter.GetUltimaSeqRegra(drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR);
                    seqImageRestr = (seqImageRestr == null) ? 0 : seqImageRestr;
                }

                //OBTENDO A ULTIMA SEQ DA TABELA CARDSXAPPSXSCHEDULERESTR DO CARTAO
                if (seqUserAppRestr == null)
                {
                    seqUserAppRestr = cardsAppsSchedTableAdapter.GetUltimaSeqRegraByCartao(drCartaoUserAppAtual.ISS_ID, drCartaoUserAppAtual.CD_ID, drCartaoUserAppAtual.CRD_SNR, drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR);
                    seqUserAppRestr = (seqUserAppRestr == null) ? 0 : seqUserAppRestr;
                }

                // Every hour of the day is visited, so an existing rule for an hour outside the
                // allowed list is explicitly turned off.
                for (int hora = 0; hora <= 23; hora++)
                {
                    bool liberaRegra = (horasLiberarRegrasHorario.Find(item => item == hora) == null) ? false : true;

                    DataRow[] rowAux = null;
                    if (dtCardImagesAppsSched != null && dtCardImagesAppsSched.Rows.Count > 0)
                    {
                        rowAux = dtCardImagesAppsSched.Select("CIAPPSR_WEEKDAY = " + diaSemana.ToString() + " AND CIAPPSR_HOUR = " + hora.ToString());
                    }
                    else
                    {
                        rowAux = null;
                    }

                    // An existing image rule is set to "A" when its hour is allowed and to "I"
                    // when it is not. A missing rule is inserted only for an allowed hour, with
                    // sequence last+1, and the counter then advances by one.
                    if (rowAux != null && rowAux.Length > 0)
                    {
                        //ATUALIZA REGRA DA HORA
                        cardImagesAppsSchedTableAdapter.AlterarRegra(liberaRegra ? "A" : "I", dataHoraAtual, nomeUsuarioProdata, dtCardImagesAppsSched[0].USR_ID, dtCardImagesAppsSched[0].CI_ID, dtCardImagesAppsSched[0].ISS_ID, idAppRestricaoHorario, Convert.ToDecimal(rowAux[0]["CIAPP_SEQNBR"]), Convert.ToDecimal(rowAux[0]["CIAPPSR_SEQNBR"]));
                    }
                    else
                    {
                        //INCLUI REGRA DA HORA
                        if (liberaRegra)
                        {
                            cardImagesAppsSchedTableAdapter.InserirRegra(drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR, seqImageRestr.Value + 1, diaSemana, hora, dataHoraAtual, nomeUsuarioProdata);
                            seqImageRestr = seqImageRestr + seqRegrasImagemInfo;
                        }
                    }

                    rowAux = null;
                    if (dtCardsAppsSched != null && dtCardsAppsSched.Rows.Count > 0)
                    {
                        rowAux = dtCardsAppsSched.Select("CRDAPPSR_WEEKDAY = " + diaSemana.ToString() + " AND CRDAPPSR_HOUR = " + hora.ToString());
                    }
                    else
                    {
                        rowAux = null;
                    }

                    // A missing card rule is inserted with code "T", and only for an allowed hour;
                    // the counter then advances by one. The branches below update an existing rule
                    // in three cases only: STATUS "A", UPDATESTATUS "A" and a blocked hour; STATUS
                    // "T", UPDATESTATUS other than "C" and a blocked hour; UPDATESTATUS "C",
                    // STATUS "A" and an allowed hour. Any other combination is left as it is.
                    if ((rowAux == null || rowAux.Length == 0) && liberaRegra)
                    {
                        cardsAppsSchedTableAdapter.Insert(drCartaoUserAppAtual.ISS_ID, drCartaoUserAppAtual.CD_ID, drCartaoUserAppAtual.CRD_SNR, drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR, seqUserAppRestr.Value + 1, diaSemana, Convert.ToDecimal(hora), null, "T", dataHoraAtual, nomeUsuarioProdata);
                        seqUserAppRestr = seqUserAppRestr + seqRegrasImagemInfo;
                    }
                    else if (rowAux != null && rowAux.Length > 0)
                    {
                        if (rowAux[0]["CRDAPPSR_STATUS"].ToString() == "A" && rowAux[0]["CRDAPPSR_UPDATESTATUS"].ToString() == "A" && !liberaRegra)
                        {
                            cardsAppsSchedTableAdapter.Update(diaSemana, hora, "C", "A", dataHoraAtual, nomeUsuarioProdata, drCartaoUserAppAtual.ISS_ID, drCartaoUserAppAtual.CD_ID, drCartaoUserAppAtual.CRD_SNR, drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR, Convert.ToDecimal(rowAux[0]["CRDAPPSR_SEQNBR"]));
                        }
                        else if (rowAux[0]["CRDAPPSR_STATUS"].ToString() == "T" && rowAux[0]["CRDAPPSR_UPDATESTATUS"].ToString() != "C" && !liberaRegra)
                        {
                            //ALTERA IMAGEM PARA GRAVAÇÃO NO TRANSPORTE APENAS SE O VALOR NÃO TIVER SIDO ALTERADO ANTES
                            cardsAppsSchedTableAdapter.Update(diaSemana, hora, "C", "T", dataHoraAtual, nomeUsuarioProdata, drCartaoUserAppAtual.ISS_ID, drCartaoUserAppAtual.CD_ID, drCartaoUserAppAtual.CRD_SNR, drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR, Convert.ToDecimal(rowAux[0]["CRDAPPSR_SEQNBR"]));
                        }
                        else if (rowAux[0]["CRDAPPSR_UPDATESTATUS"].ToString() == "C" && rowAux[0]["CRDAPPSR_STATUS"].ToString() == "A" && liberaRegra)
                        {
                            cardsAppsSchedTableAdapter.Update(diaSemana, hora, "A", "T", dataHoraAtual, nomeUsuarioProdata, drCartaoUserAppAtual.ISS_ID, drCartaoUserAppAtual.CD_ID, drCartaoUserAppAtual.CRD_SNR, drCartaoUserAppAtual.USR_ID, drCartaoUserAppAtual.CI_ID, drCartaoUserAppAtual.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserAppAtual.CIAPP_SEQNBR, Convert.ToDecimal(rowAux[0]["CRDAPPSR_SEQNBR"]));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Rethrows with the message only, so the catch in SincronizarUsers rolls back and
                // logs.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Sets the daily credit limit for one weekday of a card link, in the image-level and
        /// card-level info tables, inside the caller's transaction. The limit is 2 per flagged
        /// shift, capped at 4. For each table: a missing row is inserted when the limit is
        /// positive. An existing row is switched off when the limit is 0, and otherwise updated to
        /// the new limit.
        /// </summary>
        private void ControlaCreditoDia(DsESCALUNOCARTAO.CARDSXUSERSXAPPLICATIONSRow drCartaoUserApp, int diaSemana, bool Mat, bool Ves, bool Not, ref decimal? seqImageRestrInfo, ref decimal? seqUserAppRestrInfo, OracleConnection cnx, OracleTransaction tran)
        {
            int seqCreditosImagemInfo = 1;

            try
            {
                DateTime dataHoraAtual = DateTime.Now;

                DsESCALUNOCARTAO.CARDIMAGESXAPPSXSCHEDRESTRINFODataTable dtCardIMSchedResInfoAtual = new DsESCALUNOCARTAO.CARDIMAGESXAPPSXSCHEDRESTRINFODataTable();
                DsESCALUNOCARTAOTableAdapters.CARDIMAGESXAPPSXSCHEDRESTRINFOTableAdapter cardIMSchedResInfoAtualTableAdapter = new DsESCALUNOCARTAOTableAdapters.CARDIMAGESXAPPSXSCHEDRESTRINFOTableAdapter();
                cardIMSchedResInfoAtualTableAdapter.Connection = cnx;
                cardIMSchedResInfoAtualTableAdapter.Transaction = tran;

                DsESCALUNOCARTAO.CARDSXAPPSXSCHEDRESTRINFODataTable dtCardSchedResInfoAtual = new DsESCALUNOCARTAO.CARDSXAPPSXSCHEDRESTRINFODataTable();
                DsESCALUNOCARTAOTableAdapters.CARDSXAPPSXSCHEDRESTRINFOTableAdapter cardSchedResInfoAtualTableAdapter = new DsESCALUNOCARTAOTableAdapters.CARDSXAPPSXSCHEDRESTRINFOTableAdapter();
                cardSchedResInfoAtualTableAdapter.Connection = cnx;
                cardSchedResInfoAtualTableAdapter.Transaction = tran;

                //DEFINE O CREDITO DA CONTA DA IMAGEM / INFO
                int imageCreditUsageInfo = 0;
                if (Mat) imageCreditUsageInfo = imageCreditUsageInfo + 2;
                if (Ves) imageCreditUsageInfo = imageCreditUsageInfo + 2;
                if (Not) imageCreditUsageInfo = imageCreditUsageInfo + 2;
                // One shift gives 2. Two shifts give 4, and three shifts would give 6 but are
                // capped at 4. No shift gives 0.
                if (imageCreditUsageInfo > 4) imageCreditUsageInfo = 4;

                //OBTENDO A ULTIMA SEQ DA TABELA CARDIMAGESXAPPSXSCHEDRESTRINFO DO USUARIO
                if (seqImageRestrInfo == null)
                {
                    // Queried on the first day only; later days reuse the ref counter, which each
                    // insert advances by one.
                    seqImageRestrInfo = cardIMSchedResInfoAtualTableAdapter.GetUltimaSeqRegraByCartao(drCartaoUserApp.USR_ID, drCartaoUserApp.CI_ID, drCartaoUserApp.ISS_ID, idAppRestricaoHorario, drCartaoUserApp.CIAPP_SEQNBR);
                    seqImageRestrInfo = (seqImageRestrInfo == null) ? 0 : seqImageRestrInfo;
                }

                //OBTENDO A ULTIMA SEQ DA TABELA CARDSXAPPSXSCHEDRESTRINFO DO CARTAO
                if (seqUserAppRestrInfo == null)
                {
                    seqUserAppRestrInfo = cardSchedResInfoAtualTableAdapter.GetUltimaSeqRegraByCartao(drCartaoUserApp.ISS_ID, drCartaoUserApp.CD_ID, drCartaoUserApp.CRD_SNR, drCartaoUserApp.USR_ID, drCartaoUserApp.CI_ID, drCartaoUserApp.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserApp.CIAPP_SEQNBR);
                    seqUserAppRestrInfo = (seqUserAppRestrInfo == null) ? 0 : seqUserAppRestrInfo;
                }

                //BUSCA REGRAS DE CONTARECARGA DO USUARIO/APLICACAO E UTILIZA PARA ATUALIZAR
                dtCardIMSchedResInfoAtual = null;
                dtCardIMSchedResInfoAtual = cardIMSchedResInfoAtualTableAdapter.GetRegraByCartaoAndDiaSemana(drCartaoUserApp.USR_ID, drCartaoUserApp.CI_ID, drCartaoUserApp.ISS_ID, idAppRestricaoHorario, drCartaoUserApp.CIAPP_SEQNBR, diaSemana);
                // When there is no row and the limit is 0, nothing is written for this day.
                if ((dtCardIMSchedResInfoAtual == null || dtCardIMSchedResInfoAtual.Rows.Count <= 0) && imageCreditUsageInfo > 0)
                {
                    cardIMSchedResInfoAtualTableAdapter.Insert(drCartaoUserApp.USR_ID, drCartaoUserApp.CI_ID, drCartaoUserApp.ISS_ID, idAppRestricaoHorario, drCartaoUserApp.CIAPP_SEQNBR, seqImageRestrInfo.Value + 1, diaSemana, imageCreditUsageInfo, "A", dataHoraAtual, nomeUsuarioProdata);
                    seqImageRestrInfo = seqImageRestrInfo + seqCreditosImagemInfo;
                }
                else if (dtCardIMSchedResInfoAtual != null && dtCardIMSchedResInfoAtual.Rows.Count > 0 && imageCreditUsageInfo == 0)
                {
                    // Switching off keeps the stored limit, using 0 when it is null, and sets
                    // status "I".
                    cardIMSchedResInfoAtualTableAdapter.Update(dtCardIMSchedResInfoAtual[0].IsCIAPPSRI_USELIMITNull() ? 0 : dtCardIMSchedResInfoAtual[0].CIAPPSRI_USELIMIT, "I", dataHoraAtual, nomeUsuarioProdata, dtCardIMSchedResInfoAtual[0].USR_ID, dtCardIMSchedResInfoAtual[0].CI_ID, dtCardIMSchedResInfoAtual[0].ISS_ID, dtCardIMSchedResInfoAtual[0].APP_ID, dtCardIMSchedResInfoAtual[0].CIAPP_SEQNBR, dtCardIMSchedResInfoAtual[0].CIAPPSRI_SEQNBR);
                }
                else if (dtCardIMSchedResInfoAtual != null && dtCardIMSchedResInfoAtual.Rows.Count > 0)
                {
                    cardIMSchedResInfoAtualTableAdapter.Update(imageCreditUsageInfo, "A", dataHoraAtual, nomeUsuarioProdata, dtCardIMSchedResInfoAtual[0].USR_ID, dtCardIMSchedResInfoAtual[0].CI_ID, dtCardIMSchedResInfoAtual[0].ISS_ID, dtCardIMSchedResInfoAtual[0].APP_ID, dtCardIMSchedResInfoAtual[0].CIAPP_SEQNBR, dtCardIMSchedResInfoAtual[0].CIAPPSRI_SEQNBR);
                }

                //BUSCA REGRAS DE CONTARECARGA DO USUARIO/APLICACAO E UTILIZA PARA ATUALIZAR
                dtCardSchedResInfoAtual = null;
                dtCardSchedResInfoAtual = cardSchedResInfoAtualTableAdapter.GetRegraByCartaoAndDiaSemana(drCartaoUserApp.ISS_ID, drCartaoUserApp.CD_ID, drCartaoUserApp.CRD_SNR, drCartaoUserApp.USR_ID, drCartaoUserApp.CI_ID, drCartaoUserApp.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserApp.CIAPP_SEQNBR, diaSemana);
                // Same three cases for the card-level table, keyed by the full card link and the
                // weekday.
                if ((dtCardSchedResInfoAtual == null || dtCardSchedResInfoAtual.Rows.Count == 0) && imageCreditUsageInfo > 0)
                {
                    cardSchedResInfoAtualTableAdapter.Insert(drCartaoUserApp.ISS_ID, drCartaoUserApp.CD_ID, drCartaoUserApp.CRD_SNR, drCartaoUserApp.USR_ID, drCartaoUserApp.CI_ID, drCartaoUserApp.APP_ISS_ID, idAppRestricaoHorario, drCartaoUserApp.CIAPP_SEQNBR, seqUserAppRestrInfo.Value + 1, diaSemana, imageCreditUsageInfo, "U", "T", dataHoraAtual, nomeUsuarioProdata);
                    seqUserAppRestrInfo = seqUserAppRestrInfo + seqCreditosImagemInfo;
                }
                else if (dtCardSchedResInfoAtual != null && dtCardSchedResInfoAtual.Rows.Count > 0 && imageCreditUsageInfo == 0)
                {
                    // Card-level switch-off passes "C","C" with the stored limit. An update with a
                    // positive limit passes "U","T", the same pair a new row is inserted with.
                    cardSchedResInfoAtualTableAdapter.Update(diaSemana, dtCardSchedResInfoAtual[0].IsCRDAPPSRI_USELIMITNull() ? 0 : dtCardSchedResInfoAtual[0].CRDAPPSRI_USELIMIT, "C", "C", dataHoraAtual, nomeUsuarioProdata, dtCardSchedResInfoAtual[0].ISS_ID, dtCardSchedResInfoAtual[0].CD_ID, dtCardSchedResInfoAtual[0].CRD_SNR, dtCardSchedResInfoAtual[0].USR_ID, dtCardSchedResInfoAtual[0].CI_ID, dtCardSchedResInfoAtual[0].APP_ISS_ID, dtCardSchedResInfoAtual[0].APP_ID, dtCardSchedResInfoAtual[0].CIAPP_SEQNBR, dtCardSchedResInfoAtual[0].CRDAPPSRI_SEQNBR);
                }
                else if (dtCardSchedResInfoAtual != null && dtCardSchedResInfoAtual.Rows.Count > 0)
                {
                    cardSchedResInfoAtualTableAdapter.Update(diaSemana, imageCreditUsageInfo, "U", "T", dataHoraAtual, nomeUsuarioProdata, dtCardSchedResInfoAtual[0].ISS_ID, dtCardSchedResInfoAtual[0].CD_ID, dtCardSchedResInfoAtual[0].CRD_SNR, dtCardSchedResInfoAtual[0].USR_ID, dtCardSchedResInfoAtual[0].CI_ID, dtCardSchedResInfoAtual[0].APP_ISS_ID, dtCardSchedResInfoAtual[0].APP_ID, dtCardSchedResInfoAtual[0].CIAPP_SEQNBR, dtCardSchedResInfoAtual[0].CRDAPPSRI_SEQNBR);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Student counterpart of SincronizarProvidersEndereco. InativaEnderecoByUser runs first
        /// for the user, then each active address of the stored person is inserted with a new
        /// sequence number. Failures are rolled back, the Users timestamp is written back and the
        /// error is logged.
        /// </summary>
        private void SincronizarUsersEndereco(DsESCALUNOCARTAO.ESCALUNOCARTAORow drAlunoCartao, OracleConnection cnx, PESSOAENDERECO pessoaEndereco)
        {
            int seqAdd = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                /* INÍCIO Inclui Endereco do User */
                DsPESSOAENDERECOTableAdapters.USERADDRESSESTableAdapter userAddressesTableAdapter = new DsPESSOAENDERECOTableAdapters.USERADDRESSESTableAdapter();
                userAddressesTableAdapter.Connection = cnx;
                userAddressesTableAdapter.Transaction = transaction;
                DateTime dataHoraAtual = DateTime.Now;

                //INATIVA ENDEREÇOS CADASTRADOS E INCLUI NOVOS
                userAddressesTableAdapter.InativaEnderecoByUser(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));

                DsPESSOAENDERECO.PESSOAENDERECODataTable dtPessoaEndereco = new DsPESSOAENDERECO.PESSOAENDERECODataTable();
                dtPessoaEndereco = pessoaEndereco.GetPessoaEndereco(drAlunoCartao.IDPESSOA.ToString(), DomAtivoInativo.Ativo.GetHashCode().ToString(), connectionStringVTMANAGER);

                if (dtPessoaEndereco.Rows.Count > 0)
                {
                    DsPESSOAENDERECOTableAdapters.USERADDRESSESTableAdapter addressesTableAdapter = new DsPESSOAENDERECOTableAdapters.USERADDRESSESTableAdapter();
                    addressesTableAdapter.Connection = cnx;
                    addressesTableAdapter.Transaction = transaction;

                    int tipoEndereco;
                    string ufPadrao = Convert.ToString(config.AppSettings.Settings["ufPadrao"].Value);

                    foreach (DsPESSOAENDERECO.PESSOAENDERECORow linhaPessoaEndereco in dtPessoaEndereco)
                    {
                        //CONVERTE TIPO ENDEREÇO VTMANAGER PARA PRODATA
                        tipoEndereco = pessoaEndereco.GetTipoEnderecoDeVTManagerParaPRODATA(Convert.ToInt32(linhaPessoaEndereco.TIPO));

                        // The sequence is read again for each row inside the transaction: max+1,
                        // max+2, and so on, starting at 1 for a user with no addresses.
                        decimal? seq = addressesTableAdapter.GetUltimaSeqAddByUser(Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));
                        if (seq == null)
                            seq = seqAdd;
                        else
                            seq = seq + seqAdd;
                        // The postal code is stripped of its dash and cut to at most 8 characters,
                        // so "12345-678" becomes "12345678"; a shorter value is sent as it is.
                        userAddressesTableAdapter.Insert(Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO), tipoEndereco, seq.Value, (linhaPessoaEndereco.IsUFNull()) ? ufPadrao : linhaPessoaEndereco.UF.ToUpper(), (linhaPessoaEndereco.IsLOGRADOURONull()) ? null : linhaPessoaEndereco.LOGRADOURO.ToUpper(), (linhaPessoaEndereco.IsNUMERONull()) ? null : linhaPessoaEndereco.NUMERO.ToUpper(), (linhaPessoaEndereco.IsCOMPLEMENTONull()) ? null : linhaPessoaEndereco.COMPLEMENTO.ToUpper(), (linhaPessoaEndereco.IsBAIRRONull()) ? null : linhaPessoaEndereco.BAIRRO.ToUpper(), (linhaPessoaEndereco.IsNOMEMUNICIPIONull()) ? null : linhaPessoaEndereco.NOMEMUNICIPIO.ToUpper(), (linhaPessoaEndereco.IsCEPNull()) ? null : new string(linhaPessoaEndereco.CEP.Replace("-", "").Take(8).ToArray()), "A", dataHoraAtual, nomeUsuarioProdata);
                    }
                }

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                // Writing back the loaded Users timestamp makes the whole Users window run again
                // next time. The other rows of this pass are still processed.
                SetDataUltimaSincronizacaoUsers(dataHoraUltimaSincronizacaoUsers);

                string aux = "IdUsuario: " + drAlunoCartao.IDINTEGRACAOUSUARIO.ToString() + " | Nome Usuário: " + drAlunoCartao.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarUsersEndereco", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Student counterpart of SincronizarProvidersTelefone. InativaTelefoneByUser runs first,
        /// then each active stored phone is inserted with its area code and number split by length.
        /// </summary>
        private void SincronizarUsersTelefone(DsESCALUNOCARTAO.ESCALUNOCARTAORow drAlunoCartao, OracleConnection cnx, PESSOATELEFONE pessoaTelefone)
        {
            int seqFone = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                /* INÍCIO Inclui Telefone do User */
                DsPESSOATELEFONETableAdapters.USERTELEPHONESTableAdapter userTelephonesTableAdapter = new DsPESSOATELEFONETableAdapters.USERTELEPHONESTableAdapter();
                userTelephonesTableAdapter.Connection = cnx;
                userTelephonesTableAdapter.Transaction = transaction;
                DateTime dataHoraAtual = DateTime.Now;

                //INATIVA FONES CADASTRADOS E INCLUI NOVOS
                userTelephonesTableAdapter.InativaTelefoneByUser(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));

                DsPESSOATELEFONE.PESSOATELEFONEDataTable dtPessoaTelefone = new DsPESSOATELEFONE.PESSOATELEFONEDataTable();
                dtPessoaTelefone = pessoaTelefone.GetPessoaTelefone(drAlunoCartao.IDPESSOA.ToString(), DomAtivoInativo.Ativo.GetHashCode().ToString(), connectionStringVTMANAGER);

                if (dtPessoaTelefone.Rows.Count > 0)
                {
                    DsPESSOATELEFONETableAdapters.USERTELEPHONESTableAdapter telephonesTableAdapter = new DsPESSOATELEFONETableAdapters.USERTELEPHONESTableAdapter();
                    telephonesTableAdapter.Connection = cnx;
                    telephonesTableAdapter.Transaction = transaction;

                    int tipoTelefone;
                    foreach (DsPESSOATELEFONE.PESSOATELEFONERow linhaPessoaTelefone in dtPessoaTelefone)
                    {
                        //CONVERTE TIPO TELEFONE VTMANAGER PARA PRODATA
                        tipoTelefone = pessoaTelefone.GetTipoTelefoneDeVTManagerParaProdata(Convert.ToInt32(linhaPessoaTelefone.TIPO));
                        decimal? ddd = null;

                        try
                        {
                            // Same split as for providers: "1133334444" (10 characters) and "(11)
                            // 3333-4444" (14 characters) both give area code 11. Any other length
                            // gives no area code, as does a non-numeric area code.
                            if (linhaPessoaTelefone.TELEFONE.Length == 10)
                            {
                                ddd = Convert.ToDecimal((linhaPessoaTelefone.TELEFONE.Substring(0, 2)));
                            }
                            else if (linhaPessoaTelefone.TELEFONE.Length == 14)
                            {
                                ddd = Convert.ToDecimal((linhaPessoaTelefone.TELEFONE.Substring(1, 2)));
                            }
                        }
                        catch
                        {
                            ddd = null;
                        }

                        decimal? seq = telephonesTableAdapter.GetUltimaSeqTelByUser(Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));
                        if (seq == null)
                            seq = seqFone;
                        else
                            seq = seq + seqFone;
                        // The number sent is the 8 digits after the area code, with the dash
                        // removed in the 14-character form, or the whole value for other lengths.
                        userTelephonesTableAdapter.Insert(Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO), tipoTelefone, seq.Value, ddd, (linhaPessoaTelefone.TELEFONE.Length == 10) ? linhaPessoaTelefone.TELEFONE.Substring(2, 8) : (linhaPessoaTelefone.TELEFONE.Length == 14) ? linhaPessoaTelefone.TELEFONE.Substring(5, 9).Replace("-", "") : linhaPessoaTelefone.TELEFONE, "A", dataHoraAtual, nomeUsuarioProdata);
                    }
                }
                /* FINAL Inclui Telefone do User */

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                SetDataUltimaSincronizacaoUsers(dataHoraUltimaSincronizacaoUsers);

                string aux = "IdUsuario: " + drAlunoCartao.IDINTEGRACAOUSUARIO.ToString() + " | Nome Usuario: " + drAlunoCartao.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarUsersTelefone", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }
        /// <summary>
        /// Student counterpart of SincronizarProvidersEmail. InativaEmailByUser runs first, then
        /// each active stored e-mail is inserted lower-cased with type idTipoEmailTrabalhoProdata.
        /// </summary>
        private void SincronizarUsersEmail(DsESCALUNOCARTAO.ESCALUNOCARTAORow drAlunoCartao, OracleConnection cnx, PESSOAENDERECOELETRONICO pessoaEnderecoEletronico)
        {
            int seqEM = 1;

            OracleTransaction transaction = cnx.BeginTransaction();

            try
            {
                /* INÍCIO Inclui E-mail do User */
                DsPESSOAENDERECOELETRONICOTableAdapters.USEREMAILSTableAdapter userEmailsTableAdapter = new DsPESSOAENDERECOELETRONICOTableAdapters.USEREMAILSTableAdapter();
                userEmailsTableAdapter.Connection = cnx;
                userEmailsTableAdapter.Transaction = transaction;
                DateTime dataHoraAtual = DateTime.Now;

                //INATIVA E-MAILS CADASTRADOS E INCLUI NOVOS
                userEmailsTableAdapter.InativaEmailByUser(dataHoraAtual, nomeUsuarioProdata, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));

                DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable dtPessoaEnderecoEletronico= new DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICODataTable();
                dtPessoaEnderecoEletronico = pessoaEnderecoEletronico.GetPessoaEnderecoEletronico(drAlunoCartao.IDPESSOA.ToString(), DomAtivoInativo.Ativo.GetHashCode().ToString(), connectionStringVTMANAGER);

                if (dtPessoaEnderecoEletronico.Rows.Count > 0)
                {
                    DsPESSOAENDERECOELETRONICOTableAdapters.USEREMAILSTableAdapter emailsTableAdapter = new DsPESSOAENDERECOELETRONICOTableAdapters.USEREMAILSTableAdapter();
                    emailsTableAdapter.Connection = cnx;
                    emailsTableAdapter.Transaction = transaction;

                    foreach (DsPESSOAENDERECOELETRONICO.PESSOAENDERECOELETRONICORow linhaPessoaEmail in dtPessoaEnderecoEletronico)
                    {
                        decimal? seq = emailsTableAdapter.GetUltimaSeqEMByUser(Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO));
                        if (seq == null)
                            seq = seqEM;
                        else
                            seq = seq + seqEM;
                        // This Insert takes the type before the user id, unlike the provider
                        // e-mail insert.
                        userEmailsTableAdapter.Insert(idTipoEmailTrabalhoProdata, Convert.ToDecimal(drAlunoCartao.IDINTEGRACAOUSUARIO), seq.Value, linhaPessoaEmail.DESCRICAO.ToLower(), "A", dataHoraAtual, nomeUsuarioProdata);
                    }
                }
                /* FINAL Inclui E-mail do User */

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                SetDataUltimaSincronizacaoUsers(dataHoraUltimaSincronizacaoUsers);

                string aux = "IdUsuario: " + drAlunoCartao.IDINTEGRACAOUSUARIO.ToString() + " | Nome Usuario: " + drAlunoCartao.NOMEPESSOA;
                LOGERRO l = new LOGERRO();
                l.Inserir(DateTime.Now, idEmpresa, idUsuario, "SN", 4, this.GetType().Assembly.GetName().Name, this.GetType().Assembly.GetName().Name, "SincronizarUsersEmail", ex.Message, aux, connectionStringVTMANAGER);
            }
            finally
            {
                transaction.Dispose();
            }
        }

        /// <summary>
        /// Weekday gate for the ScheduleRestr phase. It follows the same rules as
        /// PodeSincronizarEscLocal, using diasSemanaSincronizacaoScheduleRestr.
        /// </summary>
        private bool PodeSincronizarScheduleRestr()
        {
            try
            {
                int diaAtual = GetDiaAtual(DateTime.Today.DayOfWeek.ToString());
                string[] diasPesquisa = diasSemanaSincronizacaoScheduleRestr.Split(';');

                foreach (string diaPesquisa in diasPesquisa)
                {
                    int dia = Convert.ToInt16(diaPesquisa);
                    if (diaAtual == dia)
                        return true;
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Same as SetDataUltimaSincronizacaoEscLocal, for the
        /// dataHoraUltimaSincronizacaoScheduleRestr key.
        /// </summary>
        private void SetDataUltimaSincronizacaoScheduleRestr(DateTime data)
        {
            System.Configuration.Configuration configuracao = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None);
            AppSettingsSection sessaoAppSettings = configuracao.AppSettings;

            try
            {
                if (sessaoAppSettings != null)
                {
                    if (!sessaoAppSettings.IsReadOnly() && !sessaoAppSettings.SectionInformation.IsLocked)
                    {
                        sessaoAppSettings.Settings["dataHoraUltimaSincronizacaoScheduleRestr"].Value = Convert.ToString(data);
                        configuracao.Save(System.Configuration.ConfigurationSaveMode.Modified);
                        ConfigurationManager.RefreshSection("AppSettings");
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + " " + ex.StackTrace);
            }
        }

        /// <summary>
        /// Maps an English DayOfWeek name to 1 (Sunday) through 7 (Saturday), the scale the
        /// diasSemana settings use. Callers pass DayOfWeek.ToString(), which returns the enum
        /// member name whatever the thread culture, so each real day matches one case.
        /// </summary>
        private int GetDiaAtual(string nomeDiaHoje)
        {
            try
            {
                switch (nomeDiaHoje)
                {
                    case "Sunday":
                        return 1;
                    case "Monday":
                        return 2;
                    case "Tuesday":
                        return 3;
                    case "Wednesday":
                        return 4;
                    case "Thursday":
                        return 5;
                    case "Friday":
                        return 6;
                    case "Saturday":
                        return 7;
                    default:
                        // Any other text gives 0, which matches no configured day unless a list
                        // contains 0.
                        return 0;
                }
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// Sends one HTML notification through EmailHelper on SMTP port 587. enviaEmailCliente
        /// selects the recipient together with the normal sender, subject and body. When erro is
        /// true, the sender name, subject and body are replaced by the error ones, but the
        /// recipient chosen above is kept. Every failure, including a bad setting, is written to
        /// the event log and not rethrown.
        /// </summary>
        private void EnviarEmail(bool erro, string msgErro)
        {
            string destinatarioEmail = string.Empty;
            string nomeRemetenteEmail = string.Empty;
            string assuntoEmail = string.Empty;
            string msgEmail = string.Empty;
            try
            {
                if (enviaEmailCliente)
                {
                    destinatarioEmail = destinatario;
                    nomeRemetenteEmail = nomeRemetente;
                    assuntoEmail = assunto;
                    msgEmail = "<p class='ecxMsoNormal'>Prezado Cliente,</p> " +
                    "<p class='ecxMsoNormal'>Informamos que a sincronização de dados entre os bancos de dados PRODATA e VTMANAGER  foi realizada com sucesso.</p>" +
                    "<p class='ecxMsoNormal'><strong>Data e Hora da Sincronização: </strong><span style='COLOR: red'> &nbsp;<strong>" + DateTime.Now.ToString("dd/MM/yyyy 'às' HH:mm'h'") + "</strong></span></p>" +
                    "<p class='ecxMsoNormal'>&nbsp;</p><p class='ecxMsoNormal'>Esse email foi enviado automaticamente pelo sistema, por favor não responda.</p>" +
                    "<p class='ecxMsoNormal'>&nbsp;</p><p class='ecxMsoNormal'>Cordialmente,</p>" +
                    "<p class='ecxMsoNormal'><span style='FONT-FAMILY: 'Verdana', 'sans-serif'; FONT-SIZE: 10pt'>&nbsp;</span></p>" +
                    "<p class='ecxMsoNormal'><span style='FONT-FAMILY: 'Verdana', 'sans-serif'; FONT-SIZE: 10pt'>Pribevio - Soluções em TI.<br /></span><span style='FONT-FAMILY: Wingdings; FONT-SIZE: 7.5pt'>(</span>" +
                    "<span style='FONT-FAMILY: 'Times New Roman', 'serif'; FONT-SIZE: 12pt'> </span><span style='FONT-FAMILY: 'Verdana', 'sans-serif'; FONT-SIZE: 7.5pt'>&nbsp;(00)5555-0100 </span><span style='FONT-FAMILY: 'Verdana', 'sans-serif'; FONT-SIZE: 7.5pt'><br /></span></p>";
                }
                else
                {
                    // When enviaEmailCliente is false, the subject is built from nomeRemetenteErro
                    // instead of being read from a setting.
                    destinatarioEmail = destinatarioErro;
                    nomeRemetenteEmail = nomeRemetenteErro;
                    assuntoEmail = "Sincronização de Dados " + nomeRemetenteErro;
                    msgEmail = "<p class='ecxMsoNormal'>Informamos que a sincronização de dados entre os bancos de dados PRODATA e VTMANAGER  foi realizado com sucesso.</p>" +
                    "<p class='ecxMsoNormal'><strong>Data e Hora do Backup: </strong><span style='COLOR: red'> &nbsp;<strong>" + DateTime.Now.ToString("dd/MM/yyyy 'às' HH:mm'h'") + "</strong></span></p>" +
                    "<p class='ecxMsoNormal'>&nbsp;</p>" +
                    "<p class='ecxMsoNormal'>Esse email foi enviado automaticamente pelo sistema, por favor não responda.</p>";
                }

                // The error body is the current time in dd/MM/yyyy HH:mm form followed by msgErro.
                if (erro)
                {
                    nomeRemetenteEmail = nomeRemetenteErro;
                    assuntoEmail = assuntoErro;
                    msgEmail = "<p class='ecxMsoNormal'><strong>Data e Hora: </strong>" + DateTime.Now.ToString("dd/MM/yyyy 'às' HH:mm'h'") + "<p class='ecxMsoNormal'><strong>Erro Original: </strong>" + msgErro;
                }

                if (msgEmail != string.Empty)
                {
                    // loginEmail is passed both as the sender address and as the SMTP user name.
                    EmailHelper emailHelper = new EmailHelper(loginEmail, nomeRemetenteEmail, destinatarioEmail, null, assuntoEmail, msgEmail, true, System.Net.Mail.MailPriority.Normal, emailSMTP, loginEmail, senhaEmail, 587, false, null);
                    emailHelper.EnviarEmail();
                    EventLog.WriteEntry("O serviço " + this.ServiceName + " enviou o Email para os destinatários.", EventLogEntryType.Information);
                }
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry("Ocorreu um erro no serviço " + this.ServiceName + " Erro Original: " + ex.Message + " " + ex.StackTrace);
            }
        }

        /// <summary>
        /// Releases components when disposing, then lets ServiceBase release its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            // 
            // Sincronizador
            // 
            this.ServiceName = "Sincronizador";
        }

        #endregion
    }
}
