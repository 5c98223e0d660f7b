/*
 * Watches script progress log messages and turns workflow directives into enter and exit events.
 * Only Progress acts on input. It handles "major" messages of the form "<line number>
 * <directive>": it matches the directive against the localized workflow tokens of every available
 * locale, classifies it, and compares it with the last directive seen. A change raises
 * ExitWorkflowItem for the previous item and then EnterWorkflowItem for the new one, and an "end"
 * item is exited at once and the remembered state cleared. The three last* fields carry this state
 * between calls, so messages must arrive in execution order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using cyrevan.core;
using System.Windows;
using cyrevan.wpf;
using System.Windows.Controls;
using System.Diagnostics;
using cyrevan.script.common;

namespace cyrevan.UIAStudio
{
    class BotScriptMonitor : IScriptLog
    {

        #region IScriptLog Members

        /// <summary>
        /// Holds whatever level is assigned; no method in this class reads it, so it does not
        /// filter any message.
        /// </summary>
        private IScriptLog.LogLevels m_logLevel = (IScriptLog.LogLevels)0x1FFF;

        public IScriptLog.LogLevels LogLevel
        {
            get
            {
                return m_logLevel;
            }
            set
            {
                m_logLevel = value;
            }
        }

        /// <summary>
        /// Always false, so callers that check it are told not to send performance data here.
        /// </summary>
        public bool LogPerformance
        {
            get
            {
                return false;
            }
        }

        public string Name
        {
            get
            {
                return "BotScriptMonitor";
            }
        }

        public string Role
        {
            get
            {
                return "Bot script monitor";
            }
        }

        /// <summary>
        /// Gates Progress only; when false, progress messages are dropped without touching the
        /// remembered workflow state.
        /// </summary>
        private bool m_enabled = true;

        public bool Enabled
        {
            get
            {
                return m_enabled;
            }
            set
            {
                m_enabled = value;
            }
        }


        /// <summary>
        /// Handlers receive the classified type (such as "start", "process", "decision.true" or
        /// empty), the first whitespace-delimited directive token, and the item name, which is
        /// empty for the decision branch types.
        /// </summary>
        public delegate void WorkflowItemEventHandler(string type, string workflow, string name);
        

        /// <summary>
        /// State of the most recently entered item; an empty directive means no item is open, which
        /// suppresses the Exit before the next Enter.
        /// </summary>
        private string lastWorkflowType = string.Empty;
        private string lastWorkflowDirective = string.Empty;
        private string lastWorkflowName = string.Empty;

        public event WorkflowItemEventHandler EnterWorkflowItem;
        public event WorkflowItemEventHandler ExitWorkflowItem;

        #region IScriptLog Members

        /// <summary>
        /// Discarded, like the other log levels; only Progress is acted on.
        /// </summary>
        public void Debug(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            
        }

        public void Error(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            
        }

        public void Fatal(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            
        }

        public void Info(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            
        }

        public void Misc(string sType, System.Collections.Generic.IDictionary<string, object> infos)
        {
            
        }

        public void Performance(int scope, int depth, string typeName, int instanceId, string methodName, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sMessage, IScriptLog.LogHintEnum hint = IScriptLog.LogHintEnum.LOG_HINT_FIRST, int retryCount = 0)
        {
            
        }

        public void Progress(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            
            if (!Enabled) return;
            if (string.IsNullOrEmpty(sCategory)) return;
            if (string.IsNullOrEmpty(sMessage)) return;
            // Only the exact, case-sensitive category "major" is inspected.
            if (sCategory.Equals("major"))
            {
                // The message must start with a line number followed by a space; messages with no
                // space or a non-numeric prefix are ignored. The parsed number is not used beyond
                // this check.
                int position = sMessage.IndexOf(' ');
                if (position > -1)
                {
                    string lineNumberStr = sMessage.Substring(0, position);
                    int lineNumber = -1;

                    if (Int32.TryParse(lineNumberStr, out lineNumber))
                    {

                        // Substring keeps the leading space, which Trim removes along with
                        // trailing whitespace, so "12 #token rest" becomes "#token rest".
                        string directive = sMessage.Substring(position).Trim();
                        
                        // Requires a "#" immediately followed by a non-space character and at
                        // least three characters in all.
                        if (directive.StartsWith("#") && directive.Length > 2
                            && !Char.IsWhiteSpace(directive[1]))
                        {
                            // Every locale is tried, so directives written in any supported
                            // language are recognized; if several locales' tokens match, the state
                            // is updated once per match.
                            foreach (string l in ResolverFactory.AvailableLocales())
                            {
                                if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow")))
                                {
                                    // The token runs up to the first space or tab; it is what gets
                                    // compared with the previous directive.
                                    string workflowDirective = directive.Split(new char[] { ' ', '\t' })[0];
                                    string workflowType = string.Empty;
                                    string workflowName = string.Empty;

                                    if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.start")))
                                    {
                                        workflowType = "start";
                                        // The name is the last dot-separated segment of the token,
                                        // so a token "a.b.Login" gives "Login".
                                        workflowName = workflowDirective.Split('.').Last();
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.end")))
                                    {
                                        workflowType = "end";
                                        workflowName = workflowDirective.Split('.').Last();
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.process")))
                                    {
                                        workflowType = "process";
                                        // For process, decision and loop, the name is the free text after
                                        // the token, trimmed.
                                        workflowName = directive.Substring(workflowDirective.Length).Trim();
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.decision.true")))
                                    {
                                        // The specific decision branches are tested before plain
                                        // decision because, if the plain decision token is their
                                        // prefix, StartsWith on it would also match them.
                                        workflowType = "decision.true";
                                        workflowName = string.Empty;
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.decision.false")))
                                    {
                                        workflowType = "decision.false";
                                        workflowName = string.Empty;
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.decision.yes")))
                                    {
                                        workflowType = "decision.yes";
                                        workflowName = string.Empty;
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.decision.no")))
                                    {
                                        workflowType = "decision.no";
                                        workflowName = string.Empty;
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.decision")))
                                    {
                                        workflowType = "decision";
                                        workflowName = directive.Substring(workflowDirective.Length).Trim();
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow.loop")))
                                    {
                                        workflowType = "loop";
                                        workflowName = directive.Substring(workflowDirective.Length).Trim();
                                    }
                                    else if (directive.StartsWith(WPFResourceService.GetLocaleString(l, "directive.workflow")))
                                    {
                                        // Any other workflow token gets an empty type and keeps
                                        // the empty name.
                                        workflowType = "";
                                    }

                                    // Two consecutive messages with the same token and name raise
                                    // no events; a change in either one raises them.
                                    if(!workflowDirective.Equals(lastWorkflowDirective) || !workflowName.Equals(lastWorkflowName))
                                    {
                                        // Exit for the previous item comes before Enter for the
                                        // new one and is skipped when no item is open.
                                        if (!string.IsNullOrEmpty(lastWorkflowDirective))
                                        {
                                            ExitWorkflowItem(lastWorkflowType, lastWorkflowDirective, lastWorkflowName);
                                        }
                                        EnterWorkflowItem(workflowType, workflowDirective, workflowName);
                                    }
                                    // State is stored even when unchanged, ready for the next
                                    // comparison.
                                    lastWorkflowType = workflowType;
                                    lastWorkflowName = workflowName;
                                    lastWorkflowDirective = workflowDirective;

                                }
                            }
                            // An "end" item is closed right after the locale loop. It gets Enter
                            // (if new) and then Exit in the same call, and clearing the state
                            // means the following item raises only Enter.
                            if (!string.IsNullOrEmpty(lastWorkflowDirective) && lastWorkflowType.Equals("end"))
                            {
                                ExitWorkflowItem(lastWorkflowType, lastWorkflowDirective, lastWorkflowName);
                                lastWorkflowType = string.Empty;
                                lastWorkflowName = string.Empty;
                                lastWorkflowDirective = string.Empty;
                            }

                        }
                    }
                }
            }

        }

        public void Warn(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            
        }

        #endregion

        /// <summary>
        /// Nothing is stored by this class, so there is nothing to clear.
        /// </summary>
        void IScriptLog.ClearLogs()
        {
            
        }

        #endregion
    }


}
