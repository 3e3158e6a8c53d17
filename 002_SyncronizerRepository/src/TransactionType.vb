''' <summary>
''' Values are explicit, so member order sets nothing; 6 and 13 are unused.
''' </summary>
Public Enum TransactionType
   ChangePassword = 1
   ''' <summary>
   ''' ResetPassword shares value 1 with ChangePassword, so the two cannot be told apart once
   ''' stored, and converting 1 back to a name yields only one of them.
   ''' </summary>
   ResetPassword = ChangePassword
   CreateUser = 2
   UpdateUser = 3
   AddAccess = 4
   UpdateAccess = 5
   RemoveAccess = 7
   EnableUser = 8
   ''' <summary>
   ''' UnlockUser equals EnableUser (8) and LockUser below equals DisableUser (9), so a Select Case
   ''' branch for one name also matches its partner.
   ''' </summary>
   UnlockUser = EnableUser
   DisableUser = 9
   LockUser = DisableUser
   RemoveUser = 10
   AddMembership = 11
   ''' <summary>
   ''' AddGroup is the same value, 11, as AddMembership.
   ''' </summary>
   AddGroup = AddMembership
   RemoveMembership = 12
   ''' <summary>
   ''' Values 23 and 24 sit above where the group block starts at 14, so numeric ranges do not mark
   ''' a category.
   ''' </summary>
   LinkUser = 23
   UnlinkUser = 24

   UpdateGroup = 14
   EnableGroup = 15
   DisableGroup = 16
   RemoveGroup = 22
   LinkGroup = 25
   UnlinkGroup = 26
   ''' <summary>
   ''' Membership values for groups, contacts and computers run 47 to 52, after 43 to 46 below.
   ''' </summary>
   AddMembershipGroup = 47
   RemoveMembershipGroup = 48

   UpdateContact = 17
   EnableContact = 18
   DisableContact = 19
   CreateContact = 20
   DeleteContact = 21
   LinkContact = 27
   UnlinkContact = 28
   AddmembershipContact = 49
   RemoveMembershipContact = 50

   UpdateOU = 29
   EnableOU = 30
   DisableOU = 31
   CreateOU = 32
   DeleteOU = 33
   LinkOU = 34
   UnlinkOU = 35

   UpdateComputer = 36
   EnableComputer = 37
   DisableComputer = 38
   CreateComputer = 39
   DeleteComputer = 40
   LinkComputer = 41
   UnlinkComputer = 42
   AddMembershipComputer = 51
   RemoveMembershipComputer = 52

   RegisterUser = 43
   UserPasswordReset = 44
   UserSelfService = 45
   AutoPurchase = 46
End Enum
