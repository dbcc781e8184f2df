/*
 * Holds the host's project status as six fields and can fill them from a single delimited string
 * sent by the host. The constructor and SetDefaultValues reset every field to false or an empty
 * string. ParseStateString overwrites the fields in a fixed order and leaves all of them untouched
 * when the string is empty or does not split into exactly six parts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Security.Cryptography;

namespace GalvaNo
{
    // ProjectState class
    public class ProjectState
    {
        #region Member variables

        private bool _isOpened = false;          // track whether there is a opened project
        private bool _isSaved = false;           // track wether the project was saved
        private bool _isFromDB = false;          // track wether the project is opend from DB
        private string _projectPath = "";        // full path of project file
        private string _currentConnectionName = "";   // track the current opened DB name

        private bool _isFromFileMenu = false;  // track if it's from file menu

        #endregion

        #region Property functions

        public bool IsOpened
        {
            get { return _isOpened; }
            set { _isOpened = value; }
        }

        public bool IsSaved
        {
            get { return _isSaved; }
            set { _isSaved = value; }
        }

        public bool IsFromDB
        {
            get { return _isFromDB; }
            set { _isFromDB = value; }
        }

        public string ProjectPath
        {
            get { return _projectPath; }
            set { _projectPath = value; }
        }

        public string CurrentConnectionName
        {
            get { return _currentConnectionName; }
            set { _currentConnectionName = value; }
        }

        public bool IsFromFileMenu
        {
            get { return _isFromFileMenu; }
            set { _isFromFileMenu = value; }
        }

        #endregion

        #region Constructor

        public ProjectState()
        {
            SetDefaultValues();
        }

        #endregion

        #region Public functions

        public void SetDefaultValues()
        {
            _isOpened = false;
            _isSaved = false;
            _isFromDB = false;
            _projectPath = "";
            _currentConnectionName = "";

            _isFromFileMenu = false;
        }

        /// <summary>
        /// Fields in order: opened, saved, from DB, project path, connection name, from file menu.
        /// For example, six parts "True", "false", "x", a path, a name and "TRUE" set opened to
        /// true, saved to false, leave from-DB as it was, copy the path and the name, and set
        /// from-file-menu to true. Values are not reset first, so a rejected string keeps the
        /// previous state.
        /// </summary>
        public void ParseStateString(string projectStateString)
        {
            if (string.IsNullOrEmpty(projectStateString))
            {
                return;
            }

            List<string> strs = projectStateString.Split(Globals.SPLIT_SEPARATOR).ToList();
            // If a path or connection name contains the separator, the count goes above six and
            // the whole string is ignored.
            if (strs.Count != 6)
            {
                return;
            }

            bool boolVal = false;
            // bool.TryParse ignores case but accepts only "true" or "false", so values such as "1"
            // leave that field unchanged.
            if (bool.TryParse(strs[0], out boolVal))
            {
                _isOpened = boolVal;
            }
            if (bool.TryParse(strs[1], out boolVal))
            {
                _isSaved = boolVal;
            }
            if (bool.TryParse(strs[2], out boolVal))
            {
                _isFromDB = boolVal;
            }
            _projectPath = strs[3];
            _currentConnectionName = strs[4];

            if (bool.TryParse(strs[5], out boolVal))
            {
                _isFromFileMenu = boolVal;
            }
        }

        #endregion
    }
}
