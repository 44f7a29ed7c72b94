/*
 * Loads workflow templates from XML files in a "workflows" folder under the application path,
 * caches them by lower-cased file name, and starts workflows from the cached templates. A lock
 * guards the cache, so a thread that loads every file in the folder can run alongside callers that
 * load or fetch single templates on demand. When a loaded file's name matches the configured
 * common workflow file, its template and the lower-cased state names of its start step are kept,
 * and HasCommonWorkflowState checks against those names.
 */
using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Collections.Generic;

using Norlanor.Util;

namespace Norlanor.Workflow
{
	/// Description: Manage the workflow.
	public class WorkflowManager : System.IDisposable
	{
		private const string LOGGER_NAME = "Norlanor.Workflow.WorkflowManager";

       	//workflow template cache
		private Dictionary<string, WorkflowTemplate> _workflowTemplateCache;
        //common workflow template
        private WorkflowTemplate _commonWorkflowTemplate;
        //states of the start step of the common workflow template
        private List<string> _commonWorkflowStateList;
		//workflow directory
		private string _workflowDirectory;
        private Thread _workflowLoadingThread;
		/// <summary>
		/// Taken around every access to _workflowTemplateCache in LoadWorkflowTemplate and
		/// GetWorkflowTemplate.
		/// </summary>
		private object _cacheLock;

		internal WorkflowTemplate CommonWorkflowTemplate
		{
			get { return _commonWorkflowTemplate; }
		}

		internal WorkflowManager()
		{
			_workflowTemplateCache = new Dictionary<string, WorkflowTemplate>();
            _commonWorkflowStateList = new List<string>();
			// AppPath is joined as is, so it needs its own trailing separator; the trailing
			// separator added here lets callers append bare file names.
			_workflowDirectory = NorlanorCore.Instance.EnvironmentManager.AppPath + "workflows" + Path.DirectorySeparatorChar;
			_cacheLock = new object();
		}

		~WorkflowManager()
		{
			Dispose(false);
		}

		/// <summary>
		/// Once this has run, the cache is null, so LoadWorkflowTemplate and GetWorkflowTemplate
		/// must not be called; HasCommonWorkflowState returns false instead.
		/// </summary>
		protected virtual void Dispose(bool Disposing)
		{
			if (Disposing)
			{
				if (_workflowTemplateCache != null)
					_workflowTemplateCache.Clear();

				if (_commonWorkflowStateList != null)
					_commonWorkflowStateList.Clear();
			}

			_workflowTemplateCache = null;
            _commonWorkflowStateList = null;
			_commonWorkflowTemplate = null;
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		internal void StartMainWorkflow(string workflowFileName)
		{
			new Workflow(GetWorkflowTemplate(workflowFileName)).Start();
		}

        internal bool LoadMainWorkflow(string workflowFileName)
        {
            return LoadWorkflowTemplate(_workflowDirectory + workflowFileName);
        }

        /// <summary>
        /// Same as LoadMainWorkflow: the common template is recognised inside LoadWorkflowTemplate
        /// by file name, not by which method was called.
        /// </summary>
        internal bool LoadCommonWorkflow(string workflowFileName)
        {
            return LoadWorkflowTemplate(_workflowDirectory + workflowFileName);
        }

        internal bool LoadWorkflowTemplate(string workflowTemplatePath)
		{
            bool templateLoaded = false;
			try
			{
				// The key is only the lower-cased file name, so "C:\app\workflows\Main.XML" is
				// cached as "main.xml" regardless of directory.
				string workflowFileName = Path.GetFileName(workflowTemplatePath).ToLower();
				bool cached;
				lock (_cacheLock)
					cached = _workflowTemplateCache.ContainsKey(workflowFileName);
				// Parsing happens outside the lock so a slow XML read does not block other
				// callers, which is why the key is checked again before adding.
				if(! cached)
				{
					WorkflowTemplate workflowTemplate = XMLUtil.FromXMLFile<WorkflowTemplate>(workflowTemplatePath);
                    if (workflowTemplate == null)
                    {
                        LogManager.LogFormat(LogLevel.DEBUG, LOGGER_NAME, "Unable to load  workflow file[{0}].", new object[] { workflowFileName });
                    }
                    else
					{
						lock (_cacheLock)
						{
							// Checked again because another thread may have added it meanwhile.
							// The background loader and a caller may both parse the same file, and
							// only the first add counts; the other returns false.
							if(! _workflowTemplateCache.ContainsKey(workflowFileName))
							{
								_workflowTemplateCache.Add(workflowFileName, workflowTemplate);
                                templateLoaded = true;
							}
						}

						//Cache the states of the start step of the shared workflow template
						if(workflowFileName.Equals(NorlanorCore.Instance.NorlanorConfig.CommonWorkflowFile, StringComparison.InvariantCultureIgnoreCase))
						{
							_commonWorkflowTemplate = workflowTemplate;
							foreach (StepTemplateBase stepTemplate in workflowTemplate.StepTemplateList.StepTemplates)
                            {
                                // Only the step whose ID equals StartStepID contributes; names are
                                // lower-cased to match the lookup in HasCommonWorkflowState.
                                if (stepTemplate.ID.Equals(workflowTemplate.StartStepID))
                                {
                                   foreach (StateTemplate state in stepTemplate.StateTemplateList.StateTemplates)
                                   {
                                       // Cache the state name
                                       _commonWorkflowStateList.Add(state.Name.ToLower());
                                   }
                                }
							}
						}
					}
				}
				else
				{
					LogManager.LogFormat(LogLevel.WARN, LOGGER_NAME, "Workflow[{0}] is already in cache.", new object[] { workflowFileName });
				}
			}
			catch(Exception ex)
			{
				LogManager.Log(LogLevel.ERROR, LOGGER_NAME, "Workflow Template Load Failed, see exception", ex);
			}
            // True only when this call added the template; an existing entry, a null parse result
            // or a caught exception all give false.
            return templateLoaded;
		}

        internal void LoadAllWorkflowsAsync()
        {
            // IsBackground is left false, so the process cannot exit until the loading loop
            // finishes.
            _workflowLoadingThread = new Thread(new ThreadStart(LoadAllWorkflows));
            _workflowLoadingThread.Name = "Workflow Loading";
            _workflowLoadingThread.Start();

        }

		internal void LoadAllWorkflows()
		{
			DirectoryInfo di = new DirectoryInfo(_workflowDirectory);
			if (!di.Exists)
				return;

			// Every file is tried regardless of extension; files that fail to parse are logged
			// rather than thrown.
			foreach (FileInfo fi in di.GetFiles("*.*"))
			{
				LoadWorkflowTemplate(fi.FullName);
			}
		}

		/// <summary>
		/// Lookup lowercases the name but loading uses it as given; on a miss a load is tried and
		/// the cache read again, so an entry added meanwhile by another thread is also found, else
		/// null.
		/// </summary>
		internal WorkflowTemplate GetWorkflowTemplate(string workflowTemplateFileName)
		{
			WorkflowTemplate templateToRun = null; ;
			string workflowFileName = workflowTemplateFileName.ToLower();
			lock (_cacheLock)
			{
				_workflowTemplateCache.TryGetValue(workflowFileName, out templateToRun);
			}
			if(templateToRun == null)
			{
				LoadWorkflowTemplate(_workflowDirectory + workflowTemplateFileName);

				lock (_cacheLock)
				{
					_workflowTemplateCache.TryGetValue(workflowFileName, out templateToRun);
				}				
			}

			return templateToRun;
		}

        internal bool HasCommonWorkflowState(string state)
        {
            if (_commonWorkflowStateList == null)
                return false;
            else
                return _commonWorkflowStateList.Contains(state.ToLower());
        }
	}
}
