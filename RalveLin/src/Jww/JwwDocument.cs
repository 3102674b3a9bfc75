/*
 * Groups a JWW header, starting from JwwHeader.CreateDefault, with mutable lists of entities,
 * block definitions and images.
 */
using System;
using System.Collections.Generic;
namespace RalveLin.Jww
{
 // Convenience container for simple consumers.
 [Serializable]
 public sealed class JwwDocument
 {
  public JwwHeader Header {get;set;}=JwwHeader.CreateDefault();
  public List<JwwEntity> Entities {get;}=new();
  public List<JwwBlockDefinition> Blocks {get;}=new();
  public List<JwwImage> Images {get;}=new();
 }
}
