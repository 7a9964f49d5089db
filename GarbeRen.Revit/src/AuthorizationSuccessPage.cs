/*
 * Returns a fixed HTML page that confirms authorization and tells the user to go back to the Revit
 * plugin; the class holds no state and reads nothing from Revit, so every call returns the same
 * text.
 */
using System.Windows.Controls;
using System.Windows;
using System;

using Autodesk.Revit.DB;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Helpers;


namespace GarbeRen.Revit
{ 
    /// <summary>
    /// Has no fields, and its one method is static, so no instance is needed to get the page.
    /// </summary>
    public class AuthorizationSuccessPage
    {
        public AuthorizationSuccessPage()
        {

        }
        /// <summary>
        /// Takes no parameters and inserts nothing into the markup, so every caller gets identical
        /// HTML built from the literal below.
        /// </summary>
        public static String SuccessPage()
        {
            // In this verbatim string, HTML attributes use single quotes so the literal's
            // double-quote delimiters need no escaping. The indentation and line breaks before
            // each tag stay in the returned text, which browsers ignore when rendering. The logo
            // comes from an external address, so it appears only if the browser can fetch it.
            String htmlContent = @"
                                                    <!DOCTYPE html>
                                                    <html lang='en'>
                                                    <head>
                                                        <meta charset='UTF-8'>
                                                        <meta name='viewport' content='width=device-width, initial-scale=1.0'>
                                                        <title>Authorization Success</title>
                                                        <style>
                                                            body {
                                                                font-family: Arial, sans-serif;
                                                                text-align: center;
                                                                margin: 50px;
                                                            }

                                                            img {
                                                                max-width: 200px;
                                                            }

                                                            h1 {
                                                                color: #008000; /* Green color for success */
                                                            }

                                                            p {
                                                                color: #333;
                                                            }

                                                            a {
                                                                text-decoration: none;
                                                                color: #007bff; /* Blue color for links */
                                                            }
                                                        </style>
                                                    </head>
                                                    <body>
                                                        <img src='https://help.vendor.example/garberen/wp-content/uploads/sites/6/GarberenLogo_150x150.png' alt='GarbeRen Logo'>
                                                        <h1>Authorization Successful!</h1>
                                                        <p>Thank you for authorizing GarbeRen for Revit. You can now go back to the Revit plugin to continue.</p>
                                                    </body>
                                                    </html>
                                                    ";

            // The whole document is returned as one string, from the doctype declaration to the
            // closing html tag.
            return htmlContent;
        }

    }
}
