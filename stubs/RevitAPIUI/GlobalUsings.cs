// Project-wide imports for 010's files: its native-layer files (Module1*) name Revit API, UI and
// native types without using directives of their own.
global using Autodesk.Revit.DB;
global using Autodesk.Revit.DB.Events;
global using Autodesk.Revit.UI;
global using Autodesk.Revit.UI.Events;
global using Autodesk.Revit.Proxy.UI;
global using NativeStd;
global using ATL;
global using Autodesk.Revit.Proxy.Tags;
global using Autodesk.Revit.Proxy.DB;
global using Autodesk.Revit.Proxy.Exceptions;
global using Autodesk.Revit.Proxy.UI.Mechanical;
global using Autodesk.Revit.Proxy.DB.Fabrication;
global using Autodesk.Revit.Proxy;
global using Exception = System.Exception;
global using Autodesk.Revit.UI.Electrical;
global using Autodesk.Revit.UI.Plumbing;
global using Autodesk.Revit.DB.Plumbing;
global using PublicAPICreator = PublicAPIRuntimeMap.PublicAPICreator;
