/*
 * Runs a small .uia script through ScriptExecutor while a BotScriptMonitor is registered as a
 * script log, and checks the enter and exit events that the script's workflow directives raise.
 * Each event is recorded as one string of type, directive and name. A single list comparison then
 * checks both the order and the pairing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using cyrevan.core;
using cyrevan.script;
using cyrevan.UIAStudio;
using Xunit;

namespace UIACore.Tests
{
    public class BotScriptMonitorTests
    {
        [Fact]
        public void WorkflowDirectivesOfAScriptRunBecomePairedExitAndEnterEvents()
        {
            string script = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".uia");
            // The expected list shows the title line, the comment and the lower-case loop line
            // raising no event. It also shows DECISION.TRUE reported with an empty name, although
            // its line carries text.
            File.WriteAllText(script, string.Join("\n",
                "#UIA_TITLE Orders", "#UIA_WORKFLOW.START", "# a comment", "#UIA_WORKFLOW.PROCESS Login",
                "#UIA_WORKFLOW.PROCESS Login", "#UIA_WORKFLOW.DECISION Ok?", "#UIA_WORKFLOW.DECISION.TRUE Login",
                "#uia_workflow.loop (directives are matched case-sensitively)", "#UIA_WORKFLOW.END"));
            List<string> events = new List<string>();
            BotScriptMonitor monitor = new BotScriptMonitor();
            monitor.EnterWorkflowItem += (type, workflow, name) => events.Add("enter " + type + " " + workflow + " " + name);
            monitor.ExitWorkflowItem += (type, workflow, name) => events.Add("exit " + type + " " + workflow + " " + name);
            LogManager.Instance.AddScriptLog(monitor);
            try
            {
                Assert.True(ScriptExecutor.ExecuteScriptFile(script, false).Success);
            }
            finally
            {
                // Unregistering in finally takes the monitor out of the shared LogManager.Instance
                // even when the run or its assertion throws.
                LogManager.Instance.RemoveScriptLog(monitor);
                File.Delete(script);
            }
            // A repeated step raises nothing; the end is left as soon as it is entered.
            Assert.Equal(new[] {
                "enter start #UIA_WORKFLOW.START START",
                "exit start #UIA_WORKFLOW.START START", "enter process #UIA_WORKFLOW.PROCESS Login",
                "exit process #UIA_WORKFLOW.PROCESS Login", "enter decision #UIA_WORKFLOW.DECISION Ok?",
                "exit decision #UIA_WORKFLOW.DECISION Ok?", "enter decision.true #UIA_WORKFLOW.DECISION.TRUE ",
                "exit decision.true #UIA_WORKFLOW.DECISION.TRUE ", "enter end #UIA_WORKFLOW.END END",
                "exit end #UIA_WORKFLOW.END END" }, events);
        }
    }
}
