/*
 * Drives a flow diagram from script progress: each progress entry is matched against the items on
 * a flow canvas, and the matching items are given a running animation while every other item is
 * stopped. The current script file and line text come from LogManager's current script node, and
 * only the zero-based line number is taken from the call's arguments. A file reference on an item
 * is resolved against the directory of each open flow file, then tested by one of five match
 * methods. Run and Stop share the item's state_RunningAnimation, which records the started
 * animation so the matching end storyboard can be chosen later. Callers must fill OpenUIFlowFiles
 * and set Enabled, or Progress does nothing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using cyrevan.core;
using System.Windows;
using cyrevan.wpf;
using System.Windows.Media.Animation;

namespace cyrevan.UIAStudio.UIFlow
{
    /// <summary>
    /// Animates the flow items whose file and line reference match the script line being run, and
    /// stops the animation on every other item. It is off by default.
    /// </summary>
    internal class UIFlowScriptMonitor : IScriptLog
    {
        /// <summary>
        /// The canvas whose children are scanned on every accepted progress entry. Only children
        /// that are FlowItem instances take part; any other child is skipped.
        /// </summary>
        private readonly UIFlowCanvas mUIFlowCanvas;
        private bool m_enabled = false;// is turned off by default
        /// <summary>
        /// The canvas is kept for the monitor's lifetime. Nothing is scanned until Enabled is set
        /// to true.
        /// </summary>
        public UIFlowScriptMonitor(UIFlowCanvas uifc)
        {
            mUIFlowCanvas = uifc;
        }

        /// <summary>
        /// While this is false, Progress returns at once, so any animation already started stays as
        /// it is until a later enabled entry stops it.
        /// </summary>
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
        /// The level is stored and returned by LogLevel, and nothing else in this class reads it.
        /// </summary>
        IScriptLog.LogLevels m_logLevel = (IScriptLog.LogLevels)0x1FFF;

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
        /// Always false. The Performance method below is empty as well.
        /// </summary>
        public bool LogPerformance
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Fixed identity strings for the log framework. They do not depend on any state.
        /// </summary>
        public string Name
        {
            get
            {
                return "UIFlowScriptMonitor";
            }
        }

        public string Role
        {
            get
            {
                return "UI Flow script monitor";
            }
        }



        /// <summary>
        /// Empty, because the monitor keeps no log text; item animations are not reset here.
        /// </summary>
        public void ClearLogs()
        {

        }

        #region IScriptLog Members

        /// <summary>
        /// Debug, Error, Fatal, Info, Misc, Performance and Warn are empty, so only Progress
        /// affects the diagram.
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

        /// <summary>
        /// Both lists are created once and handed out by reference, so callers add and remove paths
        /// directly. Progress reads OpenUIFlowFiles on each call, and OpenScriptFiles is not read
        /// in this class.
        /// </summary>
        private List<string> mOpenUIFlowFiles = new List<string>();
        private List<string> mOpenScriptFiles = new List<string>();
        /// <summary>
        /// The order of entries matters: unmatched items are stopped only during the pass for the
        /// last entry.
        /// </summary>
        public List<string> OpenUIFlowFiles
        {
            get
            {
                return mOpenUIFlowFiles;
            }
        }

        public List<string> OpenScriptFiles
        {
            get
            {
                return mOpenScriptFiles;
            }
        }

        /// <summary>
        /// For each open flow file, every FlowItem is tested against the current script file and
        /// line. A match starts its animation and adds it to runningItems, and in the last file's
        /// pass each item that never matched is stopped.
        /// </summary>
        public void Progress(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            if (!Enabled) return;

            // A value of -1 marks a log entry with no source position, so no item can be matched
            // by line.
            if (iFileLineNumber == -1)
            {
                // no source code information, aborting
                return;
            }
            // With no open flow file, no item is visited, so no animation is started or stopped.
            if (OpenUIFlowFiles.Count == 0) return;

            #region Stop All Performance Animations

            // The comparison is case-insensitive because both sides are lower-cased. A
            // FileReference is resolved against the directory of each open flow file before the
            // comparison.
            string mCurrentScriptFile = LogManager.Instance.CurrentScriptNode.Value.ParentScript.ScriptFullName.ToLowerInvariant();
            // The raw line text is used by match methods 2 to 4. Method 2 compares the whole text,
            // including any leading whitespace, and methods 2 and 3 are case-sensitive.
            string mCurrentScriptLine = LogManager.Instance.CurrentScriptNode.Value.ScriptLineText;
            // Items that matched for any open flow file, so a later file's pass does not stop them.
            HashSet<FlowItem> runningItems = new HashSet<FlowItem>();

            // The outer loop runs once per flow file, and the inner loop visits every canvas child
            // each time, so with two files each item is tested twice.
            foreach (string ff in OpenUIFlowFiles)
            {
                string mCurrentFile = ff.ToLowerInvariant();
                // The base directory for relative references. For a flow file "c:\flows\a.flow"
                // and a reference "scripts\run.txt", the resolved name is
                // "c:\flows\scripts\run.txt".
                string lCurrentDir = new FileInfo(mCurrentFile).Directory.FullName;

                #region Process Flow Item
                foreach(object itm in mUIFlowCanvas.Children)
                {
                    if(itm is FlowItem)
                    {
                        FlowItem fitm = (FlowItem)itm;

                        // These flags are reset for each item in each pass, so a match in one
                        // file's pass does not carry into the next except through runningItems.
                        bool flowItemShouldRun = false;
                        bool referencedFileMatches = false;
                        string referencedFileFullName = string.Empty;
                        // An item with no reference never matches, so in the last pass it is
                        // stopped if it was animating.
                        if (!string.IsNullOrEmpty(fitm.FileReference))
                        {
                            if (!Path.IsPathRooted(fitm.FileReference)) referencedFileFullName = Path.Combine(lCurrentDir, fitm.FileReference);
                            else referencedFileFullName = fitm.FileReference;

                            // Both sides are lower-cased before comparing, so "C:\A.txt" equals
                            // "c:\a.txt".
                            if (referencedFileFullName.ToLowerInvariant().Equals(mCurrentScriptFile))
                            {
                                // The file must also exist on disk. The check runs only after the
                                // names match, so most items never reach the file system.
                                if (File.Exists(referencedFileFullName))
                                    referencedFileMatches = true;
                            }


                        }

                        // For references that match, the method number selects the test. Any
                        // number outside 0 to 4 leaves the item unmatched, and so does an empty
                        // RefStartLine for methods 1 to 4.
                        if (referencedFileMatches)
                        {
                            // For RefMatchMethod, 0 means the whole file matches, 1 a line number
                            // or range, 2 an exact line text, 3 a line-text prefix and 4 a
                            // case-insensitive regular expression. Methods 2 to 4 apply only when
                            // RefEndLine is empty.
                            if (fitm.RefMatchMethod == 0)
                            {
                                // The return value is ignored, so an item with no configured
                                // animation still counts as running and is not stopped.
                                RunFlowItemRunningAnimation(fitm);

                                flowItemShouldRun = true;
                            }
                            else if (!string.IsNullOrEmpty(fitm.RefStartLine))
                            {
                                // Method 1 does not look at the line text. Only the position given
                                // in the arguments is tested.
                                if (fitm.RefMatchMethod == 1)
                                {
                                    // iFileLineNumber is zero-based and the references are
                                    // one-based, so 0 is line 1. A value that fails to parse
                                    // counts as 0.
                                    int reflinenum = iFileLineNumber + 1;
                                    int reflinenumstart = 0;
                                    int reflinenumend = 0;
                                    int.TryParse(fitm.RefStartLine, out reflinenumstart);
                                    int.TryParse(fitm.RefEndLine, out reflinenumend);
                                    // With start 10 and end 20, lines 10 to 20 match. If the end
                                    // is less than or equal to the start, only the start line
                                    // matches.
                                    if (reflinenumend > reflinenumstart)
                                    {
                                        // Both bounds are inclusive.
                                        if (reflinenum >= reflinenumstart && reflinenum <= reflinenumend)
                                        {
                                            RunFlowItemRunningAnimation(fitm);

                                            flowItemShouldRun = true;
                                        }
                                    }
                                    else
                                    {
                                        if (reflinenum == reflinenumstart)
                                        {
                                            RunFlowItemRunningAnimation(fitm);

                                            flowItemShouldRun = true;
                                        }
                                    }
                                }
                                else if (fitm.RefMatchMethod == 2)
                                {
                                    if (string.IsNullOrEmpty(fitm.RefEndLine))
                                    {
                                        // A match needs the current line text to equal
                                        // RefStartLine exactly.
                                        if (mCurrentScriptLine.Equals(fitm.RefStartLine))
                                        {
                                            RunFlowItemRunningAnimation(fitm);

                                            flowItemShouldRun = true;
                                        }
                                    }
                                }
                                else if (fitm.RefMatchMethod == 3)
                                {
                                    if (string.IsNullOrEmpty(fitm.RefEndLine))
                                    {
                                        // RefStartLine is a prefix. "Click" matches the line
                                        // "Click OK" but not "  Click OK" with leading spaces.
                                        if (mCurrentScriptLine.StartsWith(fitm.RefStartLine))
                                        {
                                            RunFlowItemRunningAnimation(fitm);

                                            flowItemShouldRun = true;
                                        }
                                    }
                                }
                                else if (fitm.RefMatchMethod == 4)
                                {

                                    if (string.IsNullOrEmpty(fitm.RefEndLine))
                                    {
                                        // No escaping is applied, so characters such as "." or "("
                                        // keep their regular expression meaning.
                                        string reg = fitm.RefStartLine;
                                        // RefStartLine is used directly as the pattern. An invalid
                                        // pattern matches no line.
                                        bool regMatches = false;
                                        // Regex.IsMatch throws ArgumentException for a malformed
                                        // pattern. Catching it leaves regMatches false, so the
                                        // loop continues with the next item.
                                        try { regMatches = Regex.IsMatch(mCurrentScriptLine, reg, RegexOptions.IgnoreCase); } catch (ArgumentException) { }
                                        if (regMatches)
                                        {
                                            RunFlowItemRunningAnimation(fitm);

                                            flowItemShouldRun = true;
                                        }

                                    }
                                }
                            }
                        }



                        // Each item ends up either animating or stopped, so only items that match
                        // the current line animate after each progress entry. An item is stopped
                        // in the last file's pass when no file's pass matched it.
                        if (flowItemShouldRun) runningItems.Add(fitm);
                        else if (ff == OpenUIFlowFiles[OpenUIFlowFiles.Count - 1] && !runningItems.Contains(fitm))
                        {
                            // This runs at most once per item in each Progress call, because only
                            // the last file's pass can reach it.
                            StopFlowItemRunningAnimation(fitm);
                        }
                    }
                    
                }
                #endregion
            }

            #endregion
        }

        /// <summary>
        /// Runs the end storyboard that matches the state recorded on the item, then clears that
        /// state. An unknown or empty state does nothing.
        /// </summary>
        private void StopFlowItemRunningAnimation(FlowItem fitm)
        {
            // The recorded state decides which end storyboard runs. Clearing it afterwards lets a
            // later Run start the animation again.
            if (!string.IsNullOrEmpty(fitm.state_RunningAnimation))
            {
                #region Breathing
                if (fitm.state_RunningAnimation.Equals("Breathing"))
                {
                    // The storyboard is looked up by key in the application resources on each call
                    // and cast to Storyboard.
                    fitm.BeginStoryboard((Storyboard)Application.Current.Resources["breatheEnd"]);
                    fitm.state_RunningAnimation = string.Empty;
                }
                #endregion
                #region Progressing
                else if (fitm.state_RunningAnimation.Equals("Progressing"))
                {
                    // The "Progressing" name maps to the windmill storyboards, unlike the other
                    // three, whose keys follow their names.
                    fitm.BeginStoryboard((Storyboard)Application.Current.Resources["rotateWindmillEnd"]);
                    fitm.state_RunningAnimation = string.Empty;
                }
                #endregion
                #region Rotating
                else if (fitm.state_RunningAnimation.Equals("Rotating"))
                {
                    fitm.BeginStoryboard((Storyboard)Application.Current.Resources["rotateEnd"]);
                    fitm.state_RunningAnimation = string.Empty;
                }
                #endregion
                #region Jittering
                else if (fitm.state_RunningAnimation.Equals("Jittering"))
                {
                    fitm.BeginStoryboard((Storyboard)Application.Current.Resources["jitterEnd"]);
                    fitm.state_RunningAnimation = string.Empty;
                }
                #endregion
            }
        }

        /// <summary>
        /// Starts the configured animation unless it is already the recorded state, so a restart is
        /// avoided on every matching line. It returns false when no animation is configured or the
        /// name is not recognised.
        /// </summary>
        private bool RunFlowItemRunningAnimation(FlowItem fitm)
        {
            // With no configured animation, false is returned and the recorded state is left as it
            // is.
            if (!string.IsNullOrEmpty(fitm.RunningAnimation))
            {
                bool changeStateAnimation = true;
                // This requires state_RunningAnimation to be non-null; an empty string means idle.
                if (fitm.state_RunningAnimation.Equals(fitm.RunningAnimation))
                {
                    changeStateAnimation = false;
                    return true;
                }

                if (changeStateAnimation)
                {
                    #region Breathing
                    if (fitm.RunningAnimation.Equals("Breathing"))
                    {
                        if (!fitm.state_RunningAnimation.Equals("Breathing"))
                        {
                            // The state is recorded right after the storyboard starts, so
                            // StopFlowItemRunningAnimation can later choose "breatheEnd".
                            fitm.BeginStoryboard((Storyboard)Application.Current.Resources["breatheStart"]);
                            fitm.state_RunningAnimation = "Breathing";
                        }
                        return true;
                    }
                    #endregion
                    #region Progressing
                    else if (fitm.RunningAnimation.Equals("Progressing"))
                    {
                        if (!fitm.state_RunningAnimation.Equals("Progressing"))
                        {
                            // The state is set to "Progressing", which
                            // StopFlowItemRunningAnimation maps to "rotateWindmillEnd".
                            fitm.BeginStoryboard((Storyboard)Application.Current.Resources["rotateWindmillStart"]);
                            fitm.state_RunningAnimation = "Progressing";
                        }
                        return true;
                    }
                    #endregion
                    #region Rotating
                    else if (fitm.RunningAnimation.Equals("Rotating"))
                    {
                        if (!fitm.state_RunningAnimation.Equals("Rotating"))
                        {
                            // Recorded as "Rotating", which pairs with the "rotateEnd" storyboard
                            // when the item stops.
                            fitm.BeginStoryboard((Storyboard)Application.Current.Resources["rotateStart"]);
                            fitm.state_RunningAnimation = "Rotating";
                        }
                        return true;
                    }
                    #endregion
                    #region Jittering
                    else if (fitm.RunningAnimation.Equals("Jittering"))
                    {
                        if (!fitm.state_RunningAnimation.Equals("Jittering"))
                        {
                            // Recorded as "Jittering", which pairs with the "jitterEnd" storyboard
                            // when the item stops.
                            fitm.BeginStoryboard((Storyboard)Application.Current.Resources["jitterStart"]);
                            fitm.state_RunningAnimation = "Jittering";
                        }
                        return true;
                    }
                    #endregion

                }

            }

            // Reached when the configured name is not one of the four known animations. No
            // storyboard starts and the state is unchanged.
            return false;
        }

        public void Warn(int instanceId, long tick, int iLineIndex, int iFileIndex, int iFileLineNumber, string sCategory, string sMessage)
        {
            
        }

        #endregion
    }
}
