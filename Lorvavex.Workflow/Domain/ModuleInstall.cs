/*
 * Installs the workflow modules listed by the engine into the portal's module store, as the setup
 * action of a portal configuration provider. ExecuteSetup compares each listed module with the
 * stored modules by identifier, creates records for the missing ones, lets each module finish its
 * own setup, and returns result entries for display. Migration does nothing here, and availability
 * follows a boolean setting.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Reflection;
using Lorvavex.Workflow;
using DrataVia.ValdaRex.PortalCore;
using DrataVia.Library;
using WFD = DrataVia.WFWorkflow.Domain;
using WFO = DrataVia.WFWorkflow.Objects;
using WFOConstants = DrataVia.WFWorkflow.Objects.Constantes;
using WFOAbstraction = DrataVia.WFWorkflow.Objects.Abstractions;

namespace Lorvavex.Workflow.Domain
{
    public class ModuleInstall : PortalConfigProvider
    {
        public override string ControlIdentifier
        {
            get { return "FBC6BA85-BADF-428D-91C6-720487A60675"; }
        }

        public override string SetupButtonText
        {
            get { return MngGlossary.GetText("installmodules"); }
        }


        public override List<ExecResult> ExecuteMigration(string execParam)
        {
            return null;
        }

        public override List<string> PrepareMigration(string execParam)
        {
            return null;
        }

        /// <summary>
        /// Reads the EnableRules setting and treats an absent setting as false, so setup stays
        /// unavailable until the setting is turned on.
        /// </summary>
        public override bool Enabled
        {
            get { return Settings.GetSetting<bool>("Lorvavex.Workflow.EnableRules", false); }
        }

        /// <summary>
        /// Entries come in display order: one header before the first module created or failed,
        /// then one entry per such module. A single no-pending entry is returned when nothing was
        /// created or failed. Modules already stored produce no entry.
        /// </summary>
        public override List<ExecResult> ExecuteSetup(string execParam)
        {
            List<ExecResult> resultList = new List<ExecResult>();
            var modules = DrataVia.WFWorkflow.Domain.Engine.LorvavexWorkflowModules.ListModules();

            if (modules != null && modules.Any())
            {
                // The stored list is read once before the loop, so records created during this run
                // are not added to it.
                var currentModules = WFD.Modulo.List();
                bool hasInstalled = false;
                foreach (var module in modules.OrderBy(m => m.Order))
                {
                    try
                    {
                        // Stored Guid and module Identifier are compared ignoring case, so
                        // identifiers that differ only in letter case count as already installed.
                        if (!currentModules.Where(m => m.Guid.Equals(module.Identifier, StringComparison.InvariantCultureIgnoreCase)).Any())
                        {
                            // Order is narrowed to Int16; in the default unchecked context a value
                            // outside that range wraps instead of throwing.
                            var addModule = WFD.Modulo.GetNewObject(module.Identifier,
                                                                module.Title,
                                                                module.ModuleControl,
                                                                module.ConfigURL,
                                                                module.Category,
                                                                module.Icon,
                                                                (Int16)module.Order
                                                               );
                            addModule.AssemblyInfo = GetAssemblyName(module.GetType());
                            // Modules with an inbound connection get the minimum-count entry type;
                            // all others get none.
                            addModule.TipoEntrada = module.HasInboundConnection ? WFOConstants.TipoEntrada.ouComQuantidadeMinimaParaProxima : WFOConstants.TipoEntrada.nenhum;
                            // The output type is converted by numeric value, so the module's
                            // output enum and TipoSaida must share the same underlying numbers.
                            addModule.TipoSaida = (WFOConstants.TipoSaida)(Int16)module.OutputType;
                            addModule.UsoPrazo = module.ScheduleEnabled;
                            addModule.UsoDesenho = module.DesignEnabled;
                            // Create takes the record by ref, so FinishSetup receives whatever
                            // instance Create leaves in addModule.
                            WFD.Modulo.Create(ref addModule);
                            module.FinishSetup(addModule);

                            if (!hasInstalled)
                            {
                                resultList.Add(new ExecResult()
                                {
                                    IsError = false,
                                    IsHeader = true,
                                    ExecMessage = "Modulos do workflow instalados:"
                                });
                                hasInstalled = true;
                            }
                            resultList.Add(new ExecResult()
                            {
                                IsError = false,
                                IsHeader = false,
                                ExecMessage = module.Title
                            });
                        }
                    }
                    catch
                    {
                        // Any exception for a module, even one from FinishSetup after Create has
                        // stored the record, becomes an error entry under the header. The loop
                        // then goes on to the next module.
                        if (!hasInstalled)
                        {
                            resultList.Add(new ExecResult()
                            {
                                IsError = false,
                                IsHeader = true,
                                ExecMessage = "Modulos do workflow instalados:"
                            });
                            hasInstalled = true;
                        }
                        resultList.Add(new ExecResult()
                        {
                            IsError = true,
                            IsHeader = false,
                            ExecMessage = string.Format("Erro ao importar o modulo {0}", module.Title)
                        });
                    }
                }

                if (!hasInstalled)
                {
                    resultList.Add(new ExecResult()
                        {
                            IsError = false,
                            IsHeader = false,
                            ExecMessage = "Nenhum módulo pendente de instalação."
                        });
                }
            }
            else
            {
                resultList.Add(new ExecResult()
                {
                    IsError = false,
                    IsHeader = false,
                    ExecMessage = "Nenhum módulo pendente de instalação."
                });
            }

            return resultList;
        }

        private string GetAssemblyName(Type moduleType)
        {
            return moduleType.Assembly.CodeBase.Substring(moduleType.Assembly.CodeBase.LastIndexOf("/") + 1) + "|" + moduleType.FullName;
        }
    }
}
