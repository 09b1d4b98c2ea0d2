/*
 * Copies property values from one object into another by reflection, guided by DAO attributes that
 * mark related objects. CloneObject walks the destination's writable properties and either assigns
 * each source value directly or deep-copies it into a new instance. GetObjectFromType creates
 * those instances, using CreateGenericList for list interfaces. When a type cannot be created, an
 * event is raised through the monitoring system instead of an exception being thrown. Every member
 * is static and keeps no shared state.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;
using DrataVia.Monitoring;
using DrataVia.Data.DAOAttributes;
using System.Reflection;
using System.Collections.Generic;

namespace DrataVia.Library
{
    public class Object
    {
        public Object()
        {
        }
        /// <summary>
        /// Fills each writable property of Destination from the same-named property of Source and
        /// recurses into related objects while RecursiveCount is at most 10. A top-level call at 0
        /// therefore reaches eleven levels, and a call at 11 leaves its destination untouched.
        /// </summary>
        [System.Obsolete("This Method is obsolete.Use the Clone method")]
        public static void CloneObject(object Destination, object Source, short RecursiveCount = 0)
        {
            //we'll not go deeper than 10 levels of objects
            if (RecursiveCount <= 10)
            {
                // The destination's runtime type decides which properties get copied.
                PropertyInfo[] properties = Destination.GetType().GetProperties();

                foreach (PropertyInfo thisProperty in properties)
                {
                    //we can only process writable properties
                    if (thisProperty.CanWrite)
                    {
                        // At the top level, a property is copied only if Source has one of the
                        // same name. Nested calls skip this check.
                        if (RecursiveCount > 0 || Source.GetType().GetProperty(thisProperty.Name) != null)
                        {
                            //get the relationship attribute (if any)
                            DAORelationship RelationshipAttribute = (DAORelationship)System.Attribute.GetCustomAttribute(thisProperty, typeof(DAORelationship));
                            //for no and many to one relationships
                            //don't go deeper (but don't instantiate either)
                            DAOShallowRead ShallowReadAttribute = (DAOShallowRead)System.Attribute.GetCustomAttribute(thisProperty, typeof(DAOShallowRead));
                            //fetch the value from the source object
                            PropertyInfo sourceProperty = Source.GetType().GetProperty(thisProperty.Name);
                            // When Source has no property of that name, which happens only in
                            // nested calls, the destination's own PropertyInfo is used to read the
                            // value from Source.
                            object Value = (sourceProperty ?? thisProperty).GetValue(Source, null);
                            //if it has an object relationship, but it's a shallowread
                            //don't instantiate
                            if (Value != null && RelationshipAttribute != null && (RelationshipAttribute.Relationship == DAORelationships.many_to_one | RelationshipAttribute.Relationship == DAORelationships.no_relationship))
                            {
                                // A many_to_one or no_relationship value marked DAOShallowRead
                                // keeps the same reference in both objects. Otherwise a new
                                // instance of RelatedType is filled from it recursively. Null
                                // values skip this branch and are assigned below.
                                if (ShallowReadAttribute != null)
                                {
                                    //it's a shallowread
                                    thisProperty.SetValue(Destination, Value, null);
                                }
                                else
                                {
                                    //instantiate a similar object
                                    //and set it to the destination
                                    object InstancedObject = GetObjectFromType(RelationshipAttribute.RelatedType);
                                    //let the recursive process continue to a depth of ten objects
                                    CloneObject(InstancedObject, Value, (short)(RecursiveCount + 1));
                                    //and now set the instanced object into the destination object
                                    thisProperty.SetValue(Destination, InstancedObject, null);
                                }
                            }
                            else
                            {
                                //if the property is an IList
                                //then we iterate its elements
                                if (thisProperty.PropertyType.FullName.ToLower().IndexOf("ilist") > -1)
                                {
                                    if (Value != null)
                                    {
                                        // Count minus one is the last index, so Count 3 gives
                                        // indexes 0 to 2. An empty list gives -1, and the loop
                                        // body does not run.
                                        int lastIndex = Conversions.ToInteger(Operators.SubtractObject(NewLateBinding.LateGet(Value, null, "Count", new object[0], null, null, null), 1));
                                        for (int i = 0; i <= lastIndex; i++)
                                        {
                                            object[] itemArguments = new object[] { i };
                                            bool[] copyBack = new bool[] { true };
                                            // Each element is read by index through late binding,
                                            // and copyBack lets a by-reference index be written
                                            // back into i.
                                            object V = NewLateBinding.LateGet(Value, null, "Item", itemArguments, null, null, copyBack);
                                            if (copyBack[0])
                                            {
                                                i = (int)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(itemArguments[0]), typeof(int));
                                            }
                                            RuntimeHelpers.GetObjectValue(V);
                                        }
                                    }
                                    //now just assign the value we have
                                    //(we don't instantiate a new list, we just
                                    //reassign the same list)
                                    thisProperty.SetValue(Destination, Value, null);
                                }
                                else
                                {
                                    // Values not handled above are assigned as-is, including null
                                    // related objects and other relationship kinds, so reference
                                    // values end up shared.
                                    thisProperty.SetValue(Destination, Value, null);
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Builds a default instance of TargetType, choosing the method by kind of type. It returns
        /// null and raises an error event when the type is missing or cannot be built.
        /// </summary>
        private static object GetObjectFromType(System.Type TargetType)
        {
            if (TargetType == null)
            {
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Library", "Can't load type (basetype not set)", DrataVia.Monitoring.EventCodes.lib_object_type_not_found, null);
                return null;
            }
            else if (Operators.CompareString(TargetType.FullName, "System.String", false) == 0)
            {
                // Strings have no parameterless constructor, so an empty string is used.
                return "";
            }
            else if (TargetType.IsValueType)
            {
                // CreateInstance with no arguments yields the zero value, for example 0 for int.
                return TargetType.InvokeMember("", BindingFlags.CreateInstance, Type.DefaultBinder, TargetType, null);
            }
            else
            {
                Type[] TypeParameters = new Type[] { };
                ConstructorInfo ObjConstructor = TargetType.GetConstructor(TypeParameters);
                // Interfaces have no constructor, so a type whose name contains ilist gets a List
                // of its first generic argument.
                if (ObjConstructor == null && TargetType.FullName.ToLower().IndexOf("ilist") != -1)
                {
                    return CreateGenericList(TargetType.GetGenericArguments()[0]);
                }
                else if (ObjConstructor == null && TargetType.FullName.ToLower().IndexOf("[]") != -1)
                {
                    // An array type gets a one-element object array holding null, whatever its
                    // element type.
                    return new object[] { null };
                }
                else
                {
                    // A type with no parameterless constructor that matched neither name test
                    // leaves this null, which leads to the error event below.
                    object objectValue = ObjConstructor == null ? null : RuntimeHelpers.GetObjectValue(ObjConstructor.Invoke(null));
                    if (objectValue == null)
                    {
                        DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Library", "Can't instantiate type : " + TargetType.FullName, DrataVia.Monitoring.EventCodes.lib_object_not_instantiated, null);
                        return null;
                    }
                    else
                    {
                        return RuntimeHelpers.GetObjectValue(objectValue);
                    }
                }
            }
        }

        /// <summary>
        /// Closes List&lt;&gt; over itemType, so int gives an empty List&lt;int&gt;.
        /// </summary>
        private static object CreateGenericList(System.Type itemType)
        {
            var genericType = typeof(System.Collections.Generic.List<>).MakeGenericType(itemType);
            return System.Activator.CreateInstance(genericType);
        }
    }
}
