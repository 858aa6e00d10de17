Option Explicit On
Option Strict On

''' <summary>
''' Being a Structure, each X1HTTPReply is copied on assignment, so the instance fields below belong
''' to each copy, while the Shared fields are held once for the whole process and are seen the same
''' from every copy.
''' </summary>
Public Structure X1HTTPReply

    ''' <summary>
    ''' Per-reply settings: two Boolean flags, followed by string values that each reply carries on
    ''' its own.
    ''' </summary>
    Public synctime As Boolean
    Public syncdate As Boolean
    Public keepaliveextra As String
    Public command As String
    Public ipKeepalive As String
    Public batchextra As String
    Public reply As String
    Public saveonterminal As Boolean
    Public onscreentimeout As String
    Public beep As String
    Public relay1 As String
    Public remoteRelay As String
    Public onlineextra As String
    Public pin As String
    Public pinAlert As String

    ''' <summary>
    ''' Each match string starts with a slash and sits next to a Boolean flag. None of the defaults
    ''' are constants, so a value assigned at run time replaces them for every instance. Note the
    ''' online flag defaults to False, while the keep-alive and batch flags default to True.
    ''' </summary>
    Public Shared keepalivematchstring As String = "/keepalive"
    Public Shared keepalivereply As Boolean = True
    Public Shared onlinematchstring As String = "/online"
    Public Shared onlinereply As Boolean = False
    Public Shared batchmatchstring As String = "/batch"
    Public Shared batchreply As Boolean = True
    Public Shared ack As Boolean = True
    Public Shared closesocket As Boolean = True
    Public Shared delayreply As Boolean = False


    ''' <summary>
    ''' Shared tag names, also writable at run time. localtrsn has no tag_ prefix but is kept in the
    ''' same group.
    ''' </summary>
    Public Shared tag_trnsc As String = "trsn"
    Public Shared tag_date As String = "date"
    Public Shared tag_time As String = "time"
    Public Shared tag_mac As String = "mac"
    Public Shared tag_id As String = "id"
    Public Shared tag_fileok As String = "file"
    Public Shared tag_commandok As String = "cmd"
    Public Shared tag_ip As String = "ip"
    Public Shared tag_hash As String = "hash"
    Public Shared tag_gateStatus As String = "gateStatus"
    Public Shared localtrsn As String = "localtrsn"
    Public Shared tag_gate As String = "gate"
End Structure
