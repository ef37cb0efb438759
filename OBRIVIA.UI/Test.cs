/*
 * Lists and runs test methods found by reflection in assemblies named by a configuration database.
 * LoadAssembliesInfo fills a static cache of TestDefinition objects keyed by TestId from the
 * GetTestsDefinition stored procedure, and both public methods call it first. GetTests returns
 * each public method marked TestMethodAttribute in classes without IgnoreClassAttribute. Methods
 * whose SetCategoryAttribute value equals the definition's SetCategory are left out. ExecuteTest
 * runs one named method between the class's static setup and teardown methods and reports the
 * outcome. Attributes are matched by type name only, and only ExecuteTest takes the lock.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Data;
using OBRIVIA.Web;

namespace OBRIVIA.UI
{
    public class Test
    {
        #region Private variables
        /// <summary>
        /// Cache keyed by TestId. It is filled only while empty, so if the procedure returns no
        /// rows it stays empty and the load is tried again on the next call.
        /// </summary>
        private static readonly BaseCollection _AssemblysInfo = new BaseCollection();
        /// <summary>
        /// Serializes ExecuteTest calls; GetTests and LoadAssembliesInfo do not take it.
        /// </summary>
        private static object _LockObject = new object();
        #endregion

        #region Attributes
        /// <summary>
        /// TestTile carries the definition's Title; Result and LastError are set only by
        /// ExecuteTest.
        /// </summary>
        public class TestResult
        {
            public bool Result;

            public string TestClass;

            public string TestName;

            public string LastError;

            public string TestTile;

            public string TestId;
        }

        private class TestDefinition
        {
            public string Title;
            public string AssemblyFile;
            public string SetCategory;
            public string TestId;
        }
        #endregion

        /// <summary>
        /// TestId selects the assembly, and ClassName must be the full type name that GetTests
        /// returns. If the type is not found, GetType returns null and CreateInstance throws, which
        /// the outer catch rewraps.
        /// </summary>
        public static TestResult ExecuteTest(string TestName, string ClassName, string TestId)
        {
            lock (_LockObject)
            {
                try
                {
                    LoadAssembliesInfo();
                    string strAssemblyFile = ((TestDefinition)(_AssemblysInfo[TestId])).AssemblyFile;

                    TestResult objRslt = new TestResult
                    {
                        TestName = TestName,
                        TestClass = ClassName,
                        TestId = TestId
                    };

                    Type objClassType = Assembly.LoadFrom(GlobalVars.ConfToken.MapPath(strAssemblyFile)).GetType(ClassName);

                    // The instance is created before any setup method runs, so the class needs a
                    // public parameterless constructor.
                    object objClass = Activator.CreateInstance(objClassType);

                    // Setup methods are public static methods carrying an attribute whose type
                    // name, in lower case, is exactly onclasssetup.
                    foreach (var item in objClassType.GetMethods(BindingFlags.Public | BindingFlags.Static))
                    {
                        foreach (var attribute in item.CustomAttributes)
                        {
                            if (attribute.AttributeType.Name.ToLower().Equals(@"onclasssetup"))
                            {
                                // Called with a one-element array holding null, so a setup method
                                // must take exactly one parameter; break keeps a method from being
                                // called twice.
                                item.Invoke(null, new object[1]);
                                break;
                            }
                        }
                    }

                    // If no method has this name, GetMethod returns null; the Invoke below then
                    // throws inside the inner try, and the test is reported as failed.
                    MethodInfo objMethodInfo = objClassType.GetMethod(TestName);

                    try
                    {
                        objMethodInfo.Invoke(objClass, null);
                        objRslt.Result = true;
                    }
                    catch (Exception ex)
                    {
                        objRslt.Result = false;
                        // Reflection wraps the test's exception in a TargetInvocationException, so
                        // the inner exception carries the test's own message.
                        objRslt.LastError = (ex.InnerException ?? ex).Message;
                    }

                    // Teardown runs after both passing and failing tests, with no arguments. A
                    // setup or teardown exception escapes to the outer catch instead, so no
                    // TestResult is returned.
                    foreach (var item in objClassType.GetMethods(BindingFlags.Public | BindingFlags.Static))
                    {
                        foreach (var attribute in item.CustomAttributes)
                        {
                            if (attribute.AttributeType.Name.ToLower().Equals(@"onclassteardown"))
                            {
                                item.Invoke(null, null);
                                break;
                            }
                        }
                    }

                    return objRslt;
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, LocalizedException.SeverityTypes.Exception);
                }
            }
        }

        /// <summary>
        /// Every call loads each defined assembly through LoadFrom and scans all of its types.
        /// </summary>
        public static List<TestResult> GetTests()
        {
            try
            {
                List<TestResult> objRslt = new List<TestResult>();

                LoadAssembliesInfo();
                foreach (var item in _AssemblysInfo.Values)
                {
                    Type[] arrayTypes = Assembly.LoadFrom(GlobalVars.ConfToken.MapPath(((TestDefinition)item).AssemblyFile)).GetTypes();

                    foreach (var ClassType in arrayTypes)
                    {
                        bool bolIgnore = false;
                        // Unlike ExecuteTest's match, this comparison is case-sensitive and
                        // includes the Attribute suffix.
                        foreach (var attribute in ClassType.CustomAttributes)
                        {
                            if (attribute.AttributeType.Name == @"IgnoreClassAttribute")
                            {
                                bolIgnore = true;
                                break;
                            }

                        }

                        if (bolIgnore)
                        {
                            continue;
                        }

                        // GetMethods() returns public instance and static methods, including
                        // inherited ones.
                        MethodInfo[] arrayMethods = ClassType.GetMethods();

                        foreach (MethodInfo methodInfo in arrayMethods)
                        {
                            bool bolProcess = false;
                            foreach (var attribute in methodInfo.CustomAttributes)
                            {
                                if (attribute.AttributeType.Name == @"TestMethodAttribute")
                                {
                                    bolProcess = true;
                                    break;
                                }
                            }

                            // Example: if the definition's SetCategory is Slow, a method marked
                            // SetCategory("Slow") is left out even though it is a TestMethod.
                            foreach (var attribute in methodInfo.CustomAttributes)
                            {
                                if (attribute.AttributeType.Name == @"SetCategoryAttribute")
                                {
                                    if (attribute.ConstructorArguments[0].Value.ToString() == ((TestDefinition)item).SetCategory)
                                    {
                                        bolProcess = false;
                                        break;
                                    }
                                }
                            }

                            if (bolProcess)
                            {
                                // TestClass holds the full name so it can be passed back to
                                // ExecuteTest for GetType.
                                TestResult c = new TestResult
                                {
                                    TestClass = ClassType.FullName,
                                    TestName = methodInfo.Name,
                                    TestTile = ((TestDefinition)item).Title,
                                    TestId = ((TestDefinition)item).TestId
                                };

                                objRslt.Add(c);
                            }
                        }
                    }
                }

                return objRslt;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, "ElvavelConfigRequest.Test.GetTests: Error occurred.",
                                                    LocalizedException.SeverityTypes.Exception);
            }
        }
        /// <summary>
        /// Does nothing once the cache holds any entry.
        /// </summary>
        private static void LoadAssembliesInfo()
        {
            if (_AssemblysInfo.Count == 0)
            {
                DataManager objdm = new DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType);
                try
                {
                    DataTable objTable = new DataTable();
                    // Rows are read only when the procedure reports success and returns at least
                    // one row.
                    if ((objdm.ExecuteStoredResult(@"GetTestsDefinition", new BaseCollection(), ref objTable)) && (objTable.Rows.Count > 0))
                    {
                        foreach (DataRow objRow in objTable.Rows)
                        {
                            TestDefinition objTestDefinition = new TestDefinition
                            {
                                Title = objRow[@"Title"].ToString(),
                                AssemblyFile = objRow[@"AssemblyFile"].ToString(),
                                SetCategory = objRow[@"SetCategory"].ToString(),
                                TestId = objRow[@"TestId"].ToString()
                            };

                            _AssemblysInfo.Add(objTestDefinition.TestId, objTestDefinition);
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "ElvavelConfigRequest.Test.GetAssemblysInfo: Error occurred.",
                                                                            LocalizedException.SeverityTypes.Exception);
                }
                finally
                {
                    // Runs after both success and failure, so the configuration connection is
                    // closed either way.
                    if (objdm != null)
                    {
                        objdm.Close();
                    }
                }
            }
        }
    }
}
