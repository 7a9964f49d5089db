// Namespaces the add-in's project supplied to every file (the SDK's implicit usings plus the Revit
// API and WPF namespaces); many files rely on them without a using line of their own.
global using System;
global using System.Collections.Generic;
global using System.IO;
global using System.Linq;
global using System.Net.Http;
global using System.Threading;
global using System.Threading.Tasks;
global using System.Windows;
global using Autodesk.Revit.DB;
global using Autodesk.Revit.UI;
global using GarbeRen.DataIsolation;
global using GarbeRen.DataIsolation.Fields;
global using EntityDao = GarbeRen.DataIsolation.EntityDao;
// 008's (GarbeRen.Common.Helpers) command class, which the add-in names plainly.
global using RelayCommand = GarbeRen.Common.Helpers.RelayCommand;
